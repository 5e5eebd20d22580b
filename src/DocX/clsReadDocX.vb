' Converts a Word .docx file into a plain-text markup where each paragraph becomes a line and
' formatting becomes bracket tags such as [b], [c] or [h1]. ReadFileToMarkup opens the package
' read-only and walks every paragraph. For each one it asks ProcessAlignment for the alignment
' tags and Convert for the tagged text of each run, then tidies the joined string. Alignment tags
' come back through two ByRef strings that are reset on every call, so nothing carries over
' between paragraphs. Any failure while reading yields an empty string.
Option Strict On
Option Explicit On
Option Infer Off
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing

Namespace LibLorbeto.DocX
Public Class clsReadDocX

    ''' <summary>
    ''' Returns the document as markup with each paragraph on its own line, so a centred paragraph
    ''' holding "Hi" adds a line break and then "[c]Hi[/c]". Descendants also finds paragraphs
    ''' inside other elements, such as table cells, and each of those gets its own line.
    ''' </summary>
    Public Function ReadFileToMarkup(strDocXFilename As String) As String

        Dim sb As New System.Text.StringBuilder
        Dim OpenTag As String = ""
        Dim CloseTag As String = ""

        Try
            ' With isEditable False nothing is written back, and the Using block closes the
            ' package before the text is post-processed.
            Using myDoc As WordprocessingDocument = WordprocessingDocument.Open(strDocXFilename, isEditable:=False)

                Dim MainDoc As Document = myDoc.MainDocumentPart.Document

                For Each para As Paragraph In MainDoc.MainDocumentPart.RootElement.Descendants(Of Paragraph)()
                    ' The line break is written before the paragraph, not after, so the string
                    ' starts with one and the last paragraph is not followed by one.
                    sb.AppendLine("")
                    ProcessAlignment(para, OpenTag, CloseTag)
                    sb.Append(OpenTag)
                    ' Runs wrapped in other elements, such as a hyperlink, are read too; runs of a
                    ' paragraph nested inside this one are left to that paragraph.
                    For Each Run As Run In para.Descendants(Of Run)().Where(Function(r) r.Ancestors(Of Paragraph)().First() Is para)
                        ' Each run is converted on its own, so two adjacent bold runs "a" and "b"
                        ' give "[b]a[/b][b]b[/b]" rather than one merged tag.
                        Dim Text As String = Convert(Run)
                        sb.Append(Text)
                    Next
                    sb.Append(CloseTag)
                Next
            End Using

            Dim strText As String = sb.ToString

            ' A left-aligned paragraph with no text leaves an empty [l][/l] pair. Only that pair
            ' is stripped, so empty centred or right-aligned pairs remain.
            strText = strText.Replace("[l][/l]", "")

            strText = LibLorbeto.Globals.modGlobals.cText.RemoveDoubleLineFeeds(strText)
            ' TrimEnd touches only the end of the string, removing trailing white space and line
            ' breaks.
            strText = strText.TrimEnd
            Return strText
        Catch ex As Exception
            ' Any exception, such as a missing file or a file that is not a Word package, gives an
            ' empty string, which a caller cannot tell apart from a document with no text.
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Both tags are cleared first, so a paragraph with no properties, no justification, or another
    ''' value such as fully justified text gets no tags. The first match among centre, left and
    ''' right wins.
    ''' </summary>
    Private Sub ProcessAlignment(para As Paragraph, ByRef OpenTag As String, ByRef CloseTag As String)

        OpenTag = ""
        CloseTag = ""

        If para.ParagraphProperties IsNot Nothing Then
            If para.ParagraphProperties.Justification IsNot Nothing Then
                If para.ParagraphProperties.Justification.Val.Equals(JustificationValues.Center) Then
                    OpenTag = "[c]"
                    CloseTag = "[/c]"
                    Exit Sub
                End If

                If para.ParagraphProperties.Justification.Val.Equals(JustificationValues.Left) Then
                    OpenTag = "[l]"
                    CloseTag = "[/l]"
                    Exit Sub
                End If

                If para.ParagraphProperties.Justification.Val.Equals(JustificationValues.Right) Then
                    OpenTag = "[r]"
                    CloseTag = "[/r]"
                    Exit Sub
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Walks the run's children in order. Properties set flags, and every Text of the run is wrapped
    ''' by them. Highlight goes innermost, then bold, italic, underline, and strike outermost. Bold
    ''' italic "x" becomes "[i][b]x[/b][/i]".
    ''' </summary>
    Private Function Convert(Run As Run) As String

        Dim sb As New System.Text.StringBuilder
        Dim prop2 As RunProperties
        Dim strText As String = ""

        ' The flags start False and are only ever set. A Text that comes before the properties
        ' element in the run is emitted untagged, because the flags are read at each Text as it is
        ' met.
        Dim bItalic As Boolean
        Dim bBold As Boolean
        Dim bStrike As Boolean
        Dim bUnderLine As Boolean

        Dim OName As String = "[b]"
        Dim OItalic As String = "[i]"
        Dim OStrike As String = "[s]"
        Dim OUnderline As String = "[u]"
        Dim CName As String = "[/b]"
        Dim CItalic As String = "[/i]"
        Dim CStrike As String = "[/s]"
        Dim CUnderline As String = "[/u]"

        Dim bHighLight As Boolean

        Dim OHighLight As String = ""
        Dim CHighLight As String = ""

        For Each ChildRun As DocumentFormat.OpenXml.OpenXmlElement In Run.Elements

            If TypeOf ChildRun Is RunProperties Then
                prop2 = CType(ChildRun, RunProperties)

                ' A toggle element with no Val means on, so a bare bold element sets bBold here,
                ' while an explicit Val is left to the checks below. Font and size elements add no
                ' markup.
                For Each cp As DocumentFormat.OpenXml.OpenXmlElement In prop2.ChildElements
                    If TypeOf cp Is RunFonts Then
                    ElseIf TypeOf cp Is FontSize Then
                    ElseIf TypeOf cp Is Italic Then
                        If CType(cp, Italic).Val Is Nothing Then
                            bItalic = True
                        End If
                    ElseIf TypeOf cp Is Bold Then
                        If CType(cp, Bold).Val Is Nothing Then
                            bBold = True
                        End If
                    ElseIf TypeOf cp Is Strike Then
                        If CType(cp, Strike).Val Is Nothing Then
                            bStrike = True
                        End If
                    End If
                Next

                ' An explicit Val turns the flag on only when it equals true; any other explicit
                ' value leaves the flag as the loop above set it.
                If prop2.Bold IsNot Nothing Then
                    If prop2.Bold.Val IsNot Nothing Then
                        If prop2.Bold.Val.Equals(New DocumentFormat.OpenXml.TrueFalseValue(True)) Then bBold = True
                    End If
                End If

                If prop2.Italic IsNot Nothing Then
                    If prop2.Italic.Val IsNot Nothing Then

                        If prop2.Italic.Val.Equals(New DocumentFormat.OpenXml.TrueFalseValue(True)) Then bItalic = True
                    End If
                End If

                If prop2.Strike IsNot Nothing Then
                    If prop2.Strike.Val IsNot Nothing Then
                        If prop2.Strike.Val.Equals(New DocumentFormat.OpenXml.TrueFalseValue(True)) Then bStrike = True
                    End If
                End If

                ' Underline counts when the element is present and its value is not None. A
                ' missing Val makes the comparison with None false, so an underline element
                ' without a value still underlines.
                If prop2.Underline IsNot Nothing AndAlso Not UnderlineValues.None.Equals(prop2.Underline.Val?.Value) Then bUnderLine = True

                ' Yellow, green, cyan, magenta, dark yellow, red and light grey map to [h1]
                ' through [h7] in that order, and any other colour falls back to [h1].
                If prop2.Highlight IsNot Nothing Then

                    If prop2.Highlight.Val.Equals(HighlightColorValues.Yellow) Then
                        bHighLight = True
                        OHighLight = "[h1]"
                        CHighLight = "[/h1]"
                    ElseIf prop2.Highlight.Val.Equals(HighlightColorValues.Green) Then
                        bHighLight = True
                        OHighLight = "[h2]"
                        CHighLight = "[/h2]"
                    ElseIf prop2.Highlight.Val.Equals(HighlightColorValues.Cyan) Then
                        bHighLight = True
                        OHighLight = "[h3]"
                        CHighLight = "[/h3]"
                    ElseIf prop2.Highlight.Val.Equals(HighlightColorValues.Magenta) Then
                        bHighLight = True
                        OHighLight = "[h4]"
                        CHighLight = "[/h4]"
                    ElseIf prop2.Highlight.Val.Equals(HighlightColorValues.DarkYellow) Then
                        bHighLight = True
                        OHighLight = "[h5]"
                        CHighLight = "[/h5]"
                    ElseIf prop2.Highlight.Val.Equals(HighlightColorValues.Red) Then
                        bHighLight = True
                        OHighLight = "[h6]"
                        CHighLight = "[/h6]"
                    ElseIf prop2.Highlight.Val.Equals(HighlightColorValues.LightGray) Then
                        bHighLight = True
                        OHighLight = "[h7]"
                        CHighLight = "[/h7]"
                    Else
                        bHighLight = True
                        OHighLight = "[h1]"
                        CHighLight = "[/h1]"
                    End If

                End If

            ElseIf TypeOf ChildRun Is Text Then
                ' Each later tag encloses the earlier ones. An empty Text still gets its tags, so
                ' an empty bold Text adds "[b][/b]"; only an untagged empty Text is skipped by the
                ' length check.
                strText = CType(ChildRun, Text).InnerText

                If bHighLight Then
                    strText = OHighLight & strText & CHighLight
                End If

                If bBold Then
                    strText = OName & strText & CName
                End If

                If bItalic Then
                    strText = OItalic & strText & CItalic
                End If

                If bUnderLine Then
                    strText = OUnderline & strText & CUnderline
                End If

                If bStrike Then
                    strText = OStrike & strText & CStrike
                End If

                If strText.Length > 0 Then sb.Append(strText)

                ' The flags stay set, because the run's properties apply to each of its Texts.
                strText = ""
            ElseIf TypeOf ChildRun Is Break Then
                If CType(ChildRun, Break).Type IsNot Nothing AndAlso CType(ChildRun, Break).Type.Equals(BreakValues.Page) Then
                End If
            End If
        Next

        Return sb.ToString

    End Function

End Class
End Namespace
