' Turns a lightweight bracket-tag markup into an RTF document string, or into plain text with the
' tags removed. The public Convert method checks its arguments and hands them to a private
' RtfConverter built for one call. That converter's own Convert runs a fixed sequence: raw RTF
' blocks written as "<rtf ... /rtf>" are swapped for placeholders, the font and colour tables are
' built, the markup is split into text and tag tokens, and each token is written out. While it
' writes, a FormattingState records which character styles, highlight and alignment are currently
' open. Placeholders are replaced with the untouched RTF blocks only after the body is finished,
' so embedded RTF never passes through escaping.
Option Strict On
Option Explicit On
Imports System.Globalization
Imports System.Text

Namespace LibLorbeto.RTFConversion
    Public NotInheritable Class clsMarkupToRtf

        ''' <summary>
        ''' Null markup is treated as empty, which yields a document with only the header and the
        ''' default paragraph settings. A null font name or colour array, or a size of zero or less,
        ''' throws before any work is done. highlightColors supplies the colours for the [h1], [h2]
        ''' ... tags in order.
        ''' </summary>
        Public Function Convert(markup As String,
                                fontName As String,
                                fontSize As Single,
                                highlightColors As Drawing.Color(),
                                Optional plainText As Boolean = False) As String
            If fontName Is Nothing Then
                Throw New ArgumentNullException(NameOf(fontName))
            End If

            If highlightColors Is Nothing Then
                Throw New ArgumentNullException(NameOf(highlightColors))
            End If

            If fontSize <= 0 Then
                Throw New ArgumentOutOfRangeException(NameOf(fontSize))
            End If

            If markup Is Nothing Then
                markup = String.Empty
            End If

            Dim converter As New RtfConverter(markup, fontName, fontSize, highlightColors, plainText)
            Return converter.Convert()
        End Function

        ''' <summary>
        ''' Holds one conversion's inputs and the buffers it writes into. Convert appends to these
        ''' buffers without clearing them, and the outer Convert creates a fresh instance for every
        ''' call.
        ''' </summary>
        Private NotInheritable Class RtfConverter
            Private ReadOnly _plainText As Boolean
            Private ReadOnly _markup As String
            ''' <summary>
            ''' Starts as the raw markup, and in RTF mode ExtractRtfEmbeds replaces it with the
            ''' placeholder version. TokenizeMarkup always reads this field, so the plain-text path
            ''' sees any "&lt;rtf" blocks as ordinary text.
            ''' </summary>
            Private _workingMarkup As String
            Private ReadOnly _fontName As String
            Private ReadOnly _fontSize As Single
            Private ReadOnly _highlightColors As Drawing.Color()
            Private ReadOnly _result As StringBuilder
            Private ReadOnly _fontTable As StringBuilder
            Private ReadOnly _colourTable As StringBuilder
            ''' <summary>
            ''' Raw RTF fragments in the order they were found; a fragment's list index is the
            ''' number in its placeholder.
            ''' </summary>
            Private ReadOnly _rtfEmbeds As List(Of String)

            Public Sub New(markup As String,
                           fontName As String,
                           fontSize As Single,
                           highlightColors As Drawing.Color(),
                           plainText As Boolean)
                Me._workingMarkup = markup
                Me._markup = markup
                Me._fontName = fontName
                Me._fontSize = fontSize
                Me._highlightColors = highlightColors
                Me._plainText = plainText
                Me._result = New StringBuilder()
                Me._fontTable = New StringBuilder()
                Me._colourTable = New StringBuilder()
                Me._rtfEmbeds = New List(Of String)()
            End Sub

            ''' <summary>
            ''' In plain-text mode, embed extraction and table building are skipped entirely.
            ''' Otherwise the steps must run in this order: extraction rewrites _workingMarkup
            ''' before BuildDocument tokenizes it, and both tables must be filled before
            ''' BuildDocument copies them into the header.
            ''' </summary>
            Public Function Convert() As String
                If Me._plainText Then
                    Return Me.ConvertToPlainText()
                End If

                Me.ExtractRtfEmbeds()
                Me.BuildFontTable()
                Me.BuildColourTable()
                Me.BuildDocument()

                Dim rtfContent As String = Me._result.ToString()
                Dim index As Integer

                ' Each placeholder ends with "@@", so replacing the placeholder for index 1 cannot
                ' match the start of the one for index 10.
                For index = 0 To Me._rtfEmbeds.Count - 1
                    Dim placeholder As String = Me.GetRtfEmbedPlaceholder(index)
                    rtfContent = rtfContent.Replace(placeholder, Me._rtfEmbeds(index))
                Next

                Return rtfContent
            End Function

            Private Sub ExtractRtfEmbeds()
                Dim builder As New StringBuilder()
                Dim index As Integer = 0

                Do While index < Me._markup.Length
                    Dim openingTagIndex As Integer = Me._markup.IndexOf("<rtf ", index, StringComparison.OrdinalIgnoreCase)

                    If openingTagIndex < 0 Then
                        builder.Append(Me._markup.Substring(index))
                        Exit Do
                    End If

                    builder.Append(Me._markup.Substring(index, openingTagIndex - index))

                    ' The search for the closing tag starts at the opening tag, so it finds the
                    ' first "/rtf>" after it, and embeds cannot nest.
                    Dim closingTagIndex As Integer = Me._markup.IndexOf("/rtf>", openingTagIndex, StringComparison.OrdinalIgnoreCase)

                    If closingTagIndex < 0 Then
                        Throw New FormatException("RTF embed is missing its closing /rtf> tag.")
                    End If

                    ' Both "<rtf " and "/rtf>" are five characters long, which is why 5 skips past
                    ' the opening tag here and past the closing tag below.
                    Dim contentStartIndex As Integer = openingTagIndex + 5
                    Dim contentLength As Integer = closingTagIndex - contentStartIndex
                    Dim rtfContent As String = Me._markup.Substring(contentStartIndex, contentLength)
                    Dim embedIndex As Integer = Me._rtfEmbeds.Count
                    Me._rtfEmbeds.Add(rtfContent)
                    builder.Append(Me.GetRtfEmbedPlaceholder(embedIndex))
                    index = closingTagIndex + 5
                Loop

                Me._workingMarkup = builder.ToString()
            End Sub

            ''' <summary>
            ''' The placeholder uses only printable ASCII with no backslashes, braces or brackets.
            ''' WriteCharacter therefore copies it unchanged, and TokenizeMarkup never treats it as
            ''' a tag. Invariant culture keeps the digits plain ASCII.
            ''' </summary>
            Private Function GetRtfEmbedPlaceholder(index As Integer) As String
                Return $"@@YWRITER_RTF_EMBED_{index.ToString(CultureInfo.InvariantCulture)}@@"
            End Function

            ''' <summary>
            ''' Keeps every text token as written, including line breaks and any brackets that did
            ''' not form a known tag, and drops only the recognised tags.
            ''' </summary>
            Private Function ConvertToPlainText() As String
                Dim builder As New StringBuilder()
                Dim tokens As List(Of MarkupToken) = Me.TokenizeMarkup()

                For Each token As MarkupToken In tokens
                    If token.IsTag Then
                        Continue For
                    End If

                    builder.Append(token.Text)
                Next

                Return builder.ToString()
            End Function

            ''' <summary>
            ''' Writes the whole document into _result: the header, the font and colour tables, the
            ''' default paragraph, and then the body token by token. Any formatting still open at
            ''' the end is closed before the final brace.
            ''' </summary>
            Private Sub BuildDocument()
                ' Opening brace, RTF header, and closing brace for font table
                Me._result.Append("{\rtf1\ansi\ansicpg1252\deff0")
                Me._result.Append("\nouicompat")
                Me._result.Append("{\fonttbl")
                Me._result.Append(Me._fontTable.ToString())
                Me._result.Append("}")
                Me._result.Append("{\colortbl")
                Me._result.Append(Me._colourTable.ToString())
                Me._result.Append("}")
                ' Set up the document to be displayed correctly.
                Me._result.Append("\viewkind4\uc1 ")
                ' Set default font size (convert points to half-points)
                Dim fontSizeHalfPoints As Integer = CInt(Math.Round(CDbl(Me._fontSize * 2.0F), MidpointRounding.AwayFromZero))
                ' Worked numbers for the half-point size: 10.5 pt gives \fs21, and 10.25 pt
                ' doubles to 20.5, which rounds away from zero to \fs21.
                Me._result.Append("\pard")
                Me._result.Append("\f0")
                Me._result.Append("\fs")
                Me._result.Append(fontSizeHalfPoints.ToString(CultureInfo.InvariantCulture))
                Me._result.Append(" ")

                ' One state object is shared by every tag and text token in the body. Formatting
                ' opened by a tag therefore stays in effect across later text tokens until a
                ' closing tag, a paragraph break or the end of the document.
                Dim state As New FormattingState()
                Dim tokens As List(Of MarkupToken) = Me.TokenizeMarkup()

                For Each token As MarkupToken In tokens
                    If token.IsTag Then
                        Me.ProcessTag(token, state)
                    Else
                        Me.WriteText(token.Text, state)
                    End If
                Next

                Me.CloseFormatting(state)
                Me._result.Append("}")
            End Sub

            ''' <summary>
            ''' Line endings become paragraph breaks. A CR followed by LF counts as one break, while
            ''' a lone CR or a lone LF each makes its own break, so "a\r\n\nb" gives two breaks.
            ''' Tabs become \tab, and every other character goes through WriteCharacter.
            ''' </summary>
            Private Sub WriteText(text As String, state As FormattingState)
                If String.IsNullOrEmpty(text) Then
                    Return
                End If

                Dim index As Integer = 0

                Do While index < text.Length
                    Dim currentCharacter As Char = text(index)

                    If currentCharacter = ControlChars.Cr Then
                        If index + 1 < text.Length AndAlso text(index + 1) = ControlChars.Lf Then
                            index += 1
                        End If

                        Me.WriteParagraphBreak(state)
                        index += 1
                        Continue Do
                    End If

                    If currentCharacter = ControlChars.Lf Then
                        Me.WriteParagraphBreak(state)
                        index += 1
                        Continue Do
                    End If

                    If currentCharacter = ControlChars.Tab Then
                        Me._result.Append("\tab ")
                        index += 1
                        Continue Do
                    End If

                    Me.WriteCharacter(currentCharacter)
                    index += 1
                Loop
            End Sub

            ''' <summary>
            ''' Ends the paragraph and starts a fresh one with \pard, which clears paragraph
            ''' properties, so the saved alignment is written again and the default font and size
            ''' are restated. Character formatting is closed first and not reopened, so bold,
            ''' italic, underline, strike and highlight never carry past a line break. A closing tag
            ''' after the break then finds its flag off and writes nothing. Alignment does carry
            ''' over, and an earlier [/c] or [/r] takes effect here as left alignment.
            ''' </summary>
            Private Sub WriteParagraphBreak(state As FormattingState)
                Dim currentAlignment As AlignmentType = state.Alignment

                Me.CloseFormatting(state)
                Me._result.Append("\par ")
                state.Bold = False
                state.Italic = False
                state.Underline = False
                state.Strike = False
                state.Highlight = 0

                Me._result.Append("\pard ")

                ' Left alignment needs no control word because \pard already resets the paragraph
                ' to left.
                Select Case currentAlignment
                    Case AlignmentType.Centre
                        Me._result.Append("\qc ")
                    Case AlignmentType.Right
                        Me._result.Append("\qr ")
                End Select

                Me._result.Append("\f0 ")
                Dim fontSizeHalfPoints As Integer = CInt(Math.Round(CDbl(Me._fontSize * 2.0F), MidpointRounding.AwayFromZero))
                Me._result.Append("\fs").Append(fontSizeHalfPoints.ToString(CultureInfo.InvariantCulture)).Append(" ")

                state.Alignment = currentAlignment
            End Sub

            Private Sub WriteCharacter(character As Char)
                Select Case character
                    Case "\"c
                        Me._result.Append("\\")
                        Return
                    Case "{"c
                        Me._result.Append("\{")
                        Return
                    Case "}"c
                        Me._result.Append("\}")
                        Return
                    Case Else
                        If character >= " "c AndAlso character <= "~"c Then
                            Me._result.Append(character)
                            Return
                        End If

                        Me.WriteUnicodeCharacter(character)
                        Return
                End Select
            End Sub

            Private Sub WriteUnicodeCharacter(character As Char)
                Dim value As Integer = CInt(AscW(character))

                If value > 32767 Then
                    value -= 65536
                End If

                Me._result.Append("\u")
                Me._result.Append(value.ToString(CultureInfo.InvariantCulture))
                Me._result.Append("?")
            End Sub

            ''' <summary>
            ''' Turns off each character style the state says is on and clears its flag; styles that
            ''' are already off produce no output. Alignment is left alone because it is a paragraph
            ''' property.
            ''' </summary>
            Private Sub CloseFormatting(state As FormattingState)
                If state.Highlight > 0 Then
                    Me._result.Append("\highlight0 ")
                    state.Highlight = 0
                End If

                If state.Strike Then
                    Me._result.Append("\strike0 ")
                    state.Strike = False
                End If

                If state.Underline Then
                    Me._result.Append("\ulnone ")
                    state.Underline = False
                End If

                If state.Italic Then
                    Me._result.Append("\i0 ")
                    state.Italic = False
                End If

                If state.Bold Then
                    Me._result.Append("\b0 ")
                    state.Bold = False
                End If
            End Sub

            ''' <summary>
            ''' Splits _workingMarkup into text tokens and tag tokens. A "[" opens a tag only if a
            ''' later "]" exists and the text between them, minus an optional leading "/", is a
            ''' known name after lower-casing. Otherwise the "[" stays as text and scanning resumes
            ''' at the next character. Example: "[[B]x" yields text "[", an opening tag "b", then
            ''' text "x", while "[x]" stays literal text.
            ''' </summary>
            Private Function TokenizeMarkup() As List(Of MarkupToken)
                Dim tokens As New List(Of MarkupToken)()
                Dim pendingStartIndex As Integer = 0
                Dim index As Integer = 0

                Do While index < Me._workingMarkup.Length
                    If Me._workingMarkup.Chars(index) = "["c Then
                        Dim endIndex As Integer = Me._workingMarkup.IndexOf("]"c, index + 1)

                        If endIndex >= 0 Then
                            Dim tagContent As String = Me._workingMarkup.Substring(index + 1, endIndex - index - 1)
                            Dim isClosing As Boolean = tagContent.StartsWith("/", StringComparison.Ordinal)
                            Dim tagName As String = If(isClosing, tagContent.Substring(1), tagContent).ToLowerInvariant()

                            If Me.IsKnownTag(tagName) Then
                                ' Text gathered since the last tag is flushed before the tag
                                ' token, so no empty text token is created between adjacent tags.
                                If index > pendingStartIndex Then
                                    tokens.Add(New MarkupToken(Me._workingMarkup.Substring(pendingStartIndex, index - pendingStartIndex)))
                                End If

                                tokens.Add(New MarkupToken(tagName, isClosing))
                                index = endIndex + 1
                                pendingStartIndex = index
                                Continue Do
                            End If
                        End If
                    End If

                    index += 1
                Loop

                If pendingStartIndex < Me._workingMarkup.Length Then
                    tokens.Add(New MarkupToken(Me._workingMarkup.Substring(pendingStartIndex)))
                End If

                Return tokens
            End Function

            ''' <summary>
            ''' Only names on this list are removed from the text. The l, ld, rd, ls and rs tags,
            ''' and any h tag beyond the number of highlight colours, are recognised and stripped
            ''' but produce no RTF in ProcessTag.
            ''' </summary>
            Private Function IsKnownTag(tagName As String) As Boolean
                Select Case tagName
                    Case "b", "i", "u", "s", "c", "r", "l", "ld", "rd", "ls", "rs"
                        Return True
                    Case "h1", "h2", "h3", "h4", "h5", "h6", "h7"
                        Return True
                    Case Else
                        Return False
                End Select
            End Function

            ''' <summary>
            ''' Each style tag writes its on or off control word only when the state flag actually
            ''' changes. Repeated [b][b] emits one \b, and a stray closing tag emits nothing. Styles
            ''' are not counted, so [b][b]x[/b]y leaves y plain.
            ''' </summary>
            Private Sub ProcessTag(token As MarkupToken, state As FormattingState)
                Dim tagName As String = token.TagName

                If token.Closing Then
                    Select Case tagName
                        Case "b"
                            If state.Bold Then
                                Me._result.Append("\b0 ")
                                state.Bold = False
                            End If
                        Case "i"
                            If state.Italic Then
                                Me._result.Append("\i0 ")
                                state.Italic = False
                            End If
                        Case "u"
                            If state.Underline Then
                                Me._result.Append("\ulnone ")
                                state.Underline = False
                            End If
                        Case "s"
                            If state.Strike Then
                                Me._result.Append("\strike0 ")
                                state.Strike = False
                            End If
                        ' Closing an alignment tag writes nothing now; it only resets the state.
                        ' The paragraph keeps its alignment until WriteParagraphBreak starts the
                        ' next one, which then comes out left-aligned.
                        Case "c"
                            If state.Alignment = AlignmentType.Centre Then
                                state.Alignment = AlignmentType.Left
                            End If
                        Case "r"
                            If state.Alignment = AlignmentType.Right Then
                                state.Alignment = AlignmentType.Left
                            End If
                        Case Else
                            ' Any valid closing highlight tag clears whichever highlight is
                            ' active, so [h1]x[/h2] ends the first highlight.
                            If Me.IsHighlightTag(tagName) AndAlso state.Highlight > 0 Then
                                Me._result.Append("\highlight0 ")
                                state.Highlight = 0
                            End If
                    End Select

                    Return
                End If

                Select Case tagName
                    Case "b"
                        If Not state.Bold Then
                            Me._result.Append("\b ")
                            state.Bold = True
                        End If
                    Case "i"
                        If Not state.Italic Then
                            Me._result.Append("\i ")
                            state.Italic = True
                        End If
                    Case "u"
                        If Not state.Underline Then
                            Me._result.Append("\ul ")
                            state.Underline = True
                        End If
                    Case "s"
                        If Not state.Strike Then
                            Me._result.Append("\strike ")
                            state.Strike = True
                        End If
                    ' \qc and \qr set the alignment of the whole paragraph being written, wherever
                    ' the tag appears within it.
                    Case "c"
                        If state.Alignment <> AlignmentType.Centre Then
                            Me._result.Append("\qc ")
                            state.Alignment = AlignmentType.Centre
                        End If
                    Case "r"
                        If state.Alignment <> AlignmentType.Right Then
                            Me._result.Append("\qr ")
                            state.Alignment = AlignmentType.Right
                        End If
                    Case Else
                        ' Highlight numbers match colour table entries because entry 0 is the
                        ' automatic colour and the caller's colours start at 1. With colours
                        ' {Yellow, Cyan}, [h2] writes \highlight2 and gives cyan. Any active
                        ' highlight is switched off before the new one is written.
                        If Me.IsHighlightTag(tagName) Then
                            Dim highlightIndex As Integer = Me.GetHighlightIndex(tagName)

                            If highlightIndex > 0 Then
                                If state.Highlight > 0 Then
                                    Me._result.Append("\highlight0 ")
                                End If

                                Me._result.Append("\highlight")
                                Me._result.Append(highlightIndex.ToString(CultureInfo.InvariantCulture))
                                Me._result.Append(" ")
                                state.Highlight = highlightIndex
                            End If
                        End If
                End Select
            End Sub

            ''' <summary>
            ''' True only for "h" followed by an integer from 1 to the number of highlight colours.
            ''' With three colours, "h3" passes and "h7" fails.
            ''' </summary>
            Private Function IsHighlightTag(tagName As String) As Boolean
                If Not tagName.StartsWith("h", StringComparison.Ordinal) Then
                    Return False
                End If

                Dim value As Integer

                If Not Integer.TryParse(tagName.Substring(1), NumberStyles.Integer, CultureInfo.InvariantCulture, value) Then
                    Return False
                End If

                Return value >= 1 AndAlso value <= Me._highlightColors.Length
            End Function

            ''' <summary>
            ''' Returns the same number that IsHighlightTag accepts, or 0 when the tag is out of
            ''' range, which ProcessTag treats as no highlight.
            ''' </summary>
            Private Function GetHighlightIndex(tagName As String) As Integer
                Dim value As Integer

                If Integer.TryParse(tagName.Substring(1), NumberStyles.Integer, CultureInfo.InvariantCulture, value) Then
                    If value >= 1 AndAlso value <= Me._highlightColors.Length Then
                        Return value
                    End If
                End If

                Return 0
            End Function

            ''' <summary>
            ''' Declares two font entries under the same escaped name. \f0 uses charset 0 and is the
            ''' one the body selects after the header and after every paragraph break; \f1 uses
            ''' charset 178.
            ''' </summary>
            Private Sub BuildFontTable()
                Me._fontTable.Append("{\f0\fnil\fcharset0 ")
                Me._fontTable.Append(Me.EscapeRtfText(Me._fontName))
                Me._fontTable.Append(";}")

                Me._fontTable.Append("{\f1\fnil\fcharset178 ")
                Me._fontTable.Append(Me.EscapeRtfText(Me._fontName))
                Me._fontTable.Append(";}")
            End Sub

            ''' <summary>
            ''' The leading ";" is an empty entry 0, the automatic colour, so the caller's first
            ''' colour becomes entry 1 and matches [h1]. An empty colour array leaves only entry 0,
            ''' and then no h tag counts as a highlight.
            ''' </summary>
            Private Sub BuildColourTable()
                Dim index As Integer

                Me._colourTable.Append(";"c)

                For index = 1 To Me._highlightColors.Length
                    Dim colour As Drawing.Color = Me._highlightColors(index - 1)
                    Me.AddColour(colour)
                Next
            End Sub

            ''' <summary>
            ''' Writes the red, green and blue bytes, each 0 to 255, as one table entry ended by
            ''' ";". The alpha channel is not written.
            ''' </summary>
            Private Sub AddColour(colour As Drawing.Color)
                Me._colourTable.Append("\red")
                Me._colourTable.Append(colour.R.ToString(CultureInfo.InvariantCulture))
                Me._colourTable.Append("\green")
                Me._colourTable.Append(colour.G.ToString(CultureInfo.InvariantCulture))
                Me._colourTable.Append("\blue")
                Me._colourTable.Append(colour.B.ToString(CultureInfo.InvariantCulture))
                Me._colourTable.Append(";"c)
            End Sub

            ''' <summary>
            ''' Escapes only backslash and braces. Unlike WriteCharacter, it leaves non-ASCII
            ''' characters unchanged, so they reach the font table as raw characters.
            ''' </summary>
            Private Function EscapeRtfText(text As String) As String
                Dim builder As New StringBuilder()
                Dim character As Char

                For Each character In text
                    Select Case character
                        Case "\"c
                            builder.Append("\\")
                            Continue For
                        Case "{"c
                            builder.Append("\{")
                            Continue For
                        Case "}"c
                            builder.Append("\}")
                            Continue For
                        Case Else
                            builder.Append(character)
                    End Select
                Next

                Return builder.ToString()
            End Function

            ''' <summary>
            ''' Uses the same entry format as the Color overload, but takes the three components as
            ''' integers and writes them as given.
            ''' </summary>
            Private Sub AddColour(red As Integer, green As Integer, blue As Integer)
                Me._colourTable.Append("\red")
                Me._colourTable.Append(red.ToString(CultureInfo.InvariantCulture))
                Me._colourTable.Append("\green")
                Me._colourTable.Append(green.ToString(CultureInfo.InvariantCulture))
                Me._colourTable.Append("\blue")
                Me._colourTable.Append(blue.ToString(CultureInfo.InvariantCulture))
                Me._colourTable.Append(";"c)
            End Sub

            ''' <summary>
            ''' Mutable record of what is currently switched on while the body is written. Highlight
            ''' is a colour table index, with 0 meaning none.
            ''' </summary>
            Private NotInheritable Class FormattingState
                Public Bold As Boolean = False
                Public Italic As Boolean = False
                Public Underline As Boolean = False
                Public Strike As Boolean = False
                Public Highlight As Integer = 0
                Public Alignment As AlignmentType = AlignmentType.Left

                ''' <summary>
                ''' Returns an independent copy of all six fields.
                ''' </summary>
                Public Function Clone() As FormattingState
                    Return New FormattingState() With {
                        .Bold = Me.Bold,
                        .Italic = Me.Italic,
                        .Underline = Me.Underline,
                        .Strike = Me.Strike,
                        .Highlight = Me.Highlight,
                        .Alignment = Me.Alignment
                    }
                End Function
            End Class

            ''' <summary>
            ''' A token is either text, with an empty TagName, or a tag, with empty Text. IsTag says
            ''' which kind it is, and Closing matters only for tags.
            ''' </summary>
            Private NotInheritable Class MarkupToken
                Public ReadOnly Text As String
                Public ReadOnly IsTag As Boolean
                Public ReadOnly TagName As String
                Public ReadOnly Closing As Boolean

                Public Sub New(textValue As String)
                    Me.Text = textValue
                    Me.IsTag = False
                    Me.TagName = String.Empty
                    Me.Closing = False
                End Sub

                ''' <summary>
                ''' The tag name arrives already lower-cased from TokenizeMarkup, and ProcessTag's
                ''' string comparisons depend on that.
                ''' </summary>
                Public Sub New(tagNameValue As String, closingValue As Boolean)
                    Me.Text = String.Empty
                    Me.IsTag = True
                    Me.TagName = tagNameValue
                    Me.Closing = closingValue
                End Sub
            End Class

            ''' <summary>
            ''' Left is the default, and it is the state that \pard alone produces.
            ''' </summary>
            Private Enum AlignmentType
                Left
                Centre
                Right
            End Enum
        End Class
    End Class
End Namespace
