Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions

Namespace LibLorbeto.RTFConversion
    Public NotInheritable Class RtfToMarkup
        ''' <summary>
        ''' Null or empty input returns an empty string. Otherwise a new RtfParser is built for each
        ''' call, so no parsing state carries over between conversions.
        ''' </summary>
        Public Function Convert(rtf As String) As String
            If String.IsNullOrEmpty(rtf) Then
                Return String.Empty
            End If

            ' The \ansicpg and \fcharset code pages come from the code-pages provider.
            Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
            Dim parser As New RtfParser(rtf)
            Return parser.Parse()
        End Function

        ''' <summary>
        ''' Parse fills the fields and nothing clears them, so each instance serves one Parse call.
        ''' </summary>
        Private NotInheritable Class RtfParser
            Private Enum AlignmentType
                Left
                Centre
                Right
                Justified
            End Enum

            ''' <summary>
            ''' Holds the character formatting and paragraph alignment in effect at the current
            ''' position. The single instance _state is edited by control words, and clones of it
            ''' are pushed at '{' and stored in each TextRun.
            ''' </summary>
            Private NotInheritable Class RtfState
                Public Bold As Boolean = False
                Public Italic As Boolean = False
                Public Underline As Boolean = False
                Public Strike As Boolean = False
                ''' <summary>
                ''' This is the RTF colour-table index from \highlightN, not the markup number;
                ''' GetMarkupHighlight converts it only when a run is written out.
                ''' </summary>
                Public HighlightIndex As Integer = 0
                ''' <summary>
                ''' Alignment applies to a whole paragraph: EndParagraph reads it from _state when
                ''' the paragraph ends, never from the runs.
                ''' </summary>
                Public Alignment As AlignmentType = AlignmentType.Left

                Public Function Clone() As RtfState
                    Return New RtfState() With {
                        .Bold = Me.Bold,
                        .Italic = Me.Italic,
                        .Underline = Me.Underline,
                        .Strike = Me.Strike,
                        .HighlightIndex = Me.HighlightIndex,
                        .Alignment = Me.Alignment
                    }
                End Function
            End Class

            ''' <summary>
            ''' A stretch of paragraph text with one formatting. The constructor clones the state,
            ''' so later edits to _state do not change runs already stored.
            ''' </summary>
            Private NotInheritable Class TextRun
                Public ReadOnly Text As String
                Public ReadOnly State As RtfState

                Public Sub New(textValue As String, stateValue As RtfState)
                    Me.Text = textValue
                    Me.State = stateValue.Clone()
                End Sub
            End Class

            ''' <summary>
            ''' One colour-table entry, with components kept as parsed (including a negative sign)
            ''' and no range check.
            ''' </summary>
            Private NotInheritable Class RtfColour
                Public ReadOnly Red As Integer
                Public ReadOnly Green As Integer
                Public ReadOnly Blue As Integer

                Public Sub New(redValue As Integer, greenValue As Integer, blueValue As Integer)
                    Me.Red = redValue
                    Me.Green = greenValue
                    Me.Blue = blueValue
                End Sub
            End Class

            ''' <summary>
            ''' Maps the font number from \fN in the font table to the code page derived from its
            ''' \fcharset; a \f word in the body uses it to switch how \'xx bytes decode.
            ''' </summary>
            Private ReadOnly _fontCodePages As New Dictionary(Of Integer, Integer)()
            Private ReadOnly _rtf As String
            ''' <summary>
            ''' Index of the next unread character in _rtf. Every parsing method moves it forward,
            ''' and ParseDocument stops when it reaches the end.
            ''' </summary>
            Private _position As Integer = 0
            ''' <summary>
            ''' Holds finished paragraphs, each followed by a newline, while _paragraphRuns holds
            ''' the paragraph still being built.
            ''' </summary>
            Private ReadOnly _document As New StringBuilder()
            Private ReadOnly _paragraphRuns As New List(Of TextRun)()
            Private ReadOnly _state As New RtfState()
            ''' <summary>
            ''' One entry per open group: the state in effect before its '{', restored at its '}'.
            ''' The count therefore equals the current nesting depth.
            ''' </summary>
            Private ReadOnly _stateStack As New Stack(Of RtfState)()
            ''' <summary>
            ''' Index 0 holds Nothing for the default entry, so list positions line up with the
            ''' numbers in \highlightN.
            ''' </summary>
            Private ReadOnly _colourTable As New List(Of RtfColour)()

            ''' <summary>
            ''' Code page used to decode \'xx bytes. It stays 1252 unless \ansicpg or a \f font from
            ''' the map changes it. It lives outside RtfState, so a '}' does not restore it.
            ''' </summary>
            Private _codePage As Integer = 1252
            Private _unicodeSkipCount As Integer = 1

            ' Groups (destinations) that are skipped while scanning the document.
            Private _skipDestination As Boolean = False
            ''' <summary>
            ''' Stack depth recorded when the current skipped group was opened, or -1 when nothing
            ''' is being skipped. EndGroup clears the skip once the count drops below it.
            ''' </summary>
            Private _skipDestinationDepth As Integer = -1

            Public Sub New(rtf As String)
                _rtf = rtf
            End Sub

            ''' <summary>
            ''' The header is read first by searching the whole string, so the font map and colour
            ''' table are complete before the body meets any \f or \highlight word. The final check
            ''' writes out text still pending when the input ends without the outermost '}' that
            ''' would otherwise end the paragraph.
            ''' </summary>
            Public Function Parse() As String
                ParseHeaderInformation()
                _position = 0
                ParseDocument()

                If _paragraphRuns.Count > 0 Then
                    EndParagraph()
                End If

                Return _document.ToString()
            End Function

            ''' <summary>
            ''' Order matters: ParseCodePage runs before ParseFontTable because fonts with charset 0
            ''' or 1 take the current _codePage. These scans only read the text and do not move
            ''' _position.
            ''' </summary>
            Private Sub ParseHeaderInformation()
                ParseCodePage()
                ParseUnicodeSkipCount()
                ParseFontTable()
                ParseColourTable()
            End Sub

            ''' <summary>
            ''' Finds the first "{\fonttbl" group and cuts out its text by brace matching. It then
            ''' pairs each \fN with a later \fcharsetN reached before a '}'. Example:
            ''' {\f0\fswiss\fcharset0 Arial;}{\f1\fcharset204 X;} records font 0 with the current
            ''' _codePage and font 1 with 1251.
            ''' </summary>
            Private Sub ParseFontTable()
                Const startToken As String = "{\fonttbl"
                Dim start As Integer = _rtf.IndexOf(startToken, StringComparison.OrdinalIgnoreCase)

                If start >= 0 Then
                    Dim [end] As Integer = FindMatchingBrace(start)

                    If [end] >= 0 Then
                        Dim fontTableContent As String = _rtf.Substring(start, [end] - start + 1)
                        ' The lazy [^\}]*? cannot cross a '}', so a font entry without \fcharset
                        ' never borrows the next entry's charset and stays out of the map.
                        Dim matches As MatchCollection = Regex.Matches(fontTableContent, "\\f(\d+)[^\}]*?\\fcharset(\d+)")

                        For Each match As Match In matches
                            Dim fontIndex As Integer = Integer.Parse(match.Groups(1).Value, CultureInfo.InvariantCulture)
                            Dim charset As Integer = Integer.Parse(match.Groups(2).Value, CultureInfo.InvariantCulture)
                            ' A later entry with the same font number overwrites the earlier one.
                            _fontCodePages(fontIndex) = GetCodePageFromCharset(charset)
                        Next
                    End If
                End If
            End Sub

            ''' <summary>
            ''' Reads the digits after the first "\ansicpg" anywhere in the text. With no digits, or
            ''' digits too large for TryParse, _codePage stays at 1252.
            ''' </summary>
            Private Sub ParseCodePage()
                Const token As String = "\ansicpg"
                Dim tokenIndex As Integer = _rtf.IndexOf(token, StringComparison.OrdinalIgnoreCase)

                If tokenIndex >= 0 Then
                    Dim valueStart As Integer = tokenIndex + token.Length
                    Dim pos As Integer = valueStart

                    While pos < _rtf.Length AndAlso Char.IsDigit(_rtf(pos))
                        pos += 1
                    End While

                    If pos > valueStart Then
                        Dim parsed As Integer
                        If Integer.TryParse(_rtf.Substring(valueStart, pos - valueStart), NumberStyles.Integer, CultureInfo.InvariantCulture, parsed) Then
                            _codePage = parsed
                        End If
                    End If
                End If
            End Sub

            Private Sub ParseUnicodeSkipCount()
                Const token As String = "\uc"
                Dim tokenIndex As Integer = _rtf.IndexOf(token, StringComparison.OrdinalIgnoreCase)

                If tokenIndex >= 0 Then
                    Dim valueStart As Integer = tokenIndex + token.Length
                    Dim pos As Integer = valueStart

                    While pos < _rtf.Length AndAlso Char.IsDigit(_rtf(pos))
                        pos += 1
                    End While

                    If pos > valueStart Then
                        Dim parsed As Integer
                        If Integer.TryParse(_rtf.Substring(valueStart, pos - valueStart), NumberStyles.Integer, CultureInfo.InvariantCulture, parsed) Then
                            _unicodeSkipCount = Math.Max(0, parsed)
                        End If
                    End If
                End If
            End Sub

            ''' <summary>
            ''' Walks the colour table one character at a time. A control word, an optional '-' and
            ''' digits set one component, and each ';' closes an entry. Example:
            ''' {\colortbl;\red255\green255\blue0;} yields [Nothing, (255,255,0)], so \highlight1
            ''' refers to that entry.
            ''' </summary>
            Private Sub ParseColourTable()
                Const startToken As String = "{\colortbl"
                Dim start As Integer = _rtf.IndexOf(startToken, StringComparison.OrdinalIgnoreCase)

                If start >= 0 Then
                    Dim [end] As Integer = FindMatchingBrace(start)

                    If [end] >= 0 Then
                        Dim contentLength As Integer = [end] - start + 1
                        Dim contentTable As String = _rtf.Substring(start, contentLength)
                        ' The leading ';' of the default entry has no components and adds nothing,
                        ' so this Nothing is what keeps the first real colour at index 1.
                        _colourTable.Add(Nothing)

                        Dim red As Integer = 0
                        Dim green As Integer = 0
                        Dim blue As Integer = 0
                        Dim redHasComponent As Boolean = False
                        Dim greenHasComponent As Boolean = False
                        Dim blueHasComponent As Boolean = False

                        Dim index As Integer = 0
                        While index < contentTable.Length
                            If contentTable(index) = "\"c Then
                                index += 1
                                Dim nameStart As Integer = index

                                While index < contentTable.Length AndAlso Char.IsLetter(contentTable(index))
                                    index += 1
                                End While

                                Dim word As String = contentTable.Substring(nameStart, index - nameStart)
                                Dim sign As Integer = 1

                                If index < contentTable.Length AndAlso contentTable(index) = "-"c Then
                                    sign = -1
                                    index += 1
                                End If

                                Dim valueStart As Integer = index
                                While index < contentTable.Length AndAlso Char.IsDigit(contentTable(index))
                                    index += 1
                                End While

                                Dim componentValue As Integer = 0
                                If index > valueStart Then
                                    ' A digit run too large for Integer leaves componentValue at
                                    ' 0, because TryParse sets its result to 0 when it fails.
                                    Integer.TryParse(contentTable.Substring(valueStart, index - valueStart), NumberStyles.Integer, CultureInfo.InvariantCulture, componentValue)
                                    componentValue *= sign
                                End If

                                ' Words other than red, green and blue, including "colortbl"
                                ' itself, are read and ignored.
                                Select Case word.ToLowerInvariant()
                                    Case "red"
                                        red = componentValue
                                        redHasComponent = True
                                    Case "green"
                                        green = componentValue
                                        greenHasComponent = True
                                    Case "blue"
                                        blue = componentValue
                                        blueHasComponent = True
                                End Select
                            ElseIf contentTable(index) = ";"c Then
                                ' An entry with no component is not added and takes no index. A
                                ' partial entry gets 0 for its missing components.
                                If redHasComponent OrElse greenHasComponent OrElse blueHasComponent Then
                                    _colourTable.Add(New RtfColour(red, green, blue))
                                End If

                                red = 0
                                green = 0
                                blue = 0
                                redHasComponent = False
                                greenHasComponent = False
                                blueHasComponent = False
                                index += 1
                            Else
                                index += 1
                            End If
                        End While
                    End If
                End If
            End Sub

            ''' <summary>
            ''' Counts every '{' and '}' from the given index and returns the index where the depth
            ''' falls back to zero, or -1 if the text ends first. Callers pass the index of a '{'.
            ''' </summary>
            Private Function FindMatchingBrace(openingPosition As Integer) As Integer
                Dim depth As Integer = 0

                For index As Integer = openingPosition To _rtf.Length - 1
                    Select Case _rtf(index)
                        Case "{"c
                            depth += 1
                        Case "}"c
                            depth -= 1
                            If depth = 0 Then
                                Return index
                            End If
                    End Select
                Next

                Return -1
            End Function

            ''' <summary>
            ''' Main loop. Every branch moves _position forward at least one character, so the loop
            ''' always reaches the end of the text.
            ''' </summary>
            Private Sub ParseDocument()
                While _position < _rtf.Length
                    Dim current As Char = _rtf(_position)
                    Select Case current
                        Case "{"c
                            BeginGroup()
                        Case "}"c
                            EndGroup()
                        Case "\"c
                            ParseControl()
                        ' Raw line breaks in the RTF source are not content. Paragraph breaks come
                        ' only from \par or an escaped line break.
                        Case ControlChars.Lf, ControlChars.Cr
                            _position += 1
                        Case Else
                            ' If we are skipping header material we simply drop the characters until the
                            ' matching closing brace appears.
                            If Not _skipDestination Then
                                AppendText(current.ToString())
                            End If
                            _position += 1
                    End Select
                End While
            End Sub

            ''' <summary>
            ''' Saves the current state, then looks ahead for a destination to skip: either \* or a
            ''' name accepted by IsIgnorableDestination. On a skip the marker and the word stay
            ''' consumed, and the depth after the push is recorded. Otherwise _position returns to
            ''' the backslash, so ParseDocument reads the control word normally.
            ''' </summary>
            Private Sub BeginGroup()
                _stateStack.Push(_state.Clone())
                _position += 1

                ' No look-ahead happens while already skipping, so nested groups never move the
                ' recorded depth. Example: a skip starts at depth 1, inner groups push to 2 and
                ' pop back to 1, and only the destination's own '}' drops the count to 0 and ends
                ' the skip.
                If _position < _rtf.Length AndAlso Not _skipDestination AndAlso _rtf(_position) = "\"c Then
                    Dim lookaheadIndex As Integer = _position
                    Dim skipMarkerDetected As Boolean = False
                    _position += 1

                    ' Accepts "\*\word"; the backslash after the asterisk is optional here.
                    If _position < _rtf.Length AndAlso _rtf(_position) = "*"c Then
                        skipMarkerDetected = True
                        _position += 1
                        If _position < _rtf.Length AndAlso _rtf(_position) = "\"c Then
                            _position += 1
                        End If
                    End If

                    Dim word As String = ReadControlWord()

                    If skipMarkerDetected OrElse IsIgnorableDestination(word) Then
                        _skipDestination = True
                        _skipDestinationDepth = _stateStack.Count
                    Else
                        _position = lookaheadIndex
                    End If
                End If
            End Sub

            ''' <summary>
            ''' A '}' with no open group is stepped over without changing state.
            ''' </summary>
            Private Sub EndGroup()
                If _stateStack.Count = 0 Then
                    _position += 1
                    Return
                End If

                Dim previous As RtfState = _stateStack.Pop()

                ' The skip ends only when the pop takes the count below the depth recorded in
                ' BeginGroup.
                If _skipDestination AndAlso _stateStack.Count < _skipDestinationDepth Then
                    _skipDestination = False
                    _skipDestinationDepth = -1
                End If

                ' Copied field by field because _state is ReadOnly and shared. Formatting set
                ' inside the group ends at its '}'.
                ' The document's own '}' ends a last paragraph that has no \par, in its alignment.
                If _stateStack.Count = 0 AndAlso _paragraphRuns.Count > 0 Then EndParagraph()
                CopyState(previous)
                _position += 1
            End Sub

            ''' <summary>
            ''' Case-insensitive list of groups whose contents, control words included, produce no
            ''' output. Only "fldinst" is listed for fields, so a field's result text is still
            ''' output.
            ''' </summary>
            Private Function IsIgnorableDestination(destination As String) As Boolean
                Select Case destination.ToLowerInvariant()
                    Case "fonttbl",
                         "colortbl",
                         "stylesheet",
                         "info",
                         "filetbl",
                         "listtable",
                         "listoverridetable",
                         "rsidtbl",
                         "xmlnstbl",
                         "themedata",
                         "datastore",
                         "latentstyles",
                         "generator",
                         "fldinst"
                        Return True
                    Case Else
                        Return False
                End Select
            End Function

            ''' <summary>
            ''' Copies every RtfState field. A new field added to RtfState must also go into Clone,
            ''' and into StatesEqual if it changes run formatting.
            ''' </summary>
            Private Sub CopyState(source As RtfState)
                _state.Bold = source.Bold
                _state.Italic = source.Italic
                _state.Underline = source.Underline
                _state.Strike = source.Strike
                _state.HighlightIndex = source.HighlightIndex
                _state.Alignment = source.Alignment
            End Sub

            ''' <summary>
            ''' Entered with _position on a backslash. It consumes a control symbol, or a control
            ''' word with its optional signed number and one space delimiter, then passes the word
            ''' to ProcessControlWord. A backslash at the very end of the input is dropped.
            ''' </summary>
            Private Sub ParseControl()
                _position += 1

                If _position >= _rtf.Length Then
                    Return
                End If

                Dim current As Char = _rtf(_position)
                Select Case current
                    Case "\"c, "{"c, "}"c
                        If Not _skipDestination Then
                            AppendText(current.ToString())
                        End If
                        _position += 1
                        Return
                    ' _position is left on the apostrophe, which is where ParseHexCharacter
                    ' expects to start.
                    Case "'"c
                        ParseHexCharacter()
                        Return
                    ' Control symbols: a non-breaking space, a non-breaking hyphen, and an escaped
                    ' line break, which is a paragraph break as \par.
                    Case "~"c, "_"c
                        If Not _skipDestination Then AppendText(If(current = "~"c, ChrW(160).ToString(), "-"))
                        _position += 1
                        Return
                    Case ControlChars.Lf, ControlChars.Cr
                        ProcessControlWord("par", 0, False)
                        _position += 1
                        Return
                    Case Else
                        Dim word As String = ReadControlWord()

                        Dim parameter As Integer = 0
                        Dim hasParameter As Boolean = False
                        Dim sign As Integer = 1

                        If _position < _rtf.Length AndAlso _rtf(_position) = "-"c Then
                            sign = -1
                            _position += 1
                        End If

                        Dim startDigits As Integer = _position

                        While _position < _rtf.Length AndAlso Char.IsDigit(_rtf(_position))
                            _position += 1
                        End While

                        If _position > startDigits Then
                            parameter = Integer.Parse(_rtf.Substring(startDigits, _position - startDigits), CultureInfo.InvariantCulture) * sign
                            hasParameter = True
                        End If

                        ' One space after a control word is its delimiter, not text; any further
                        ' spaces are kept as text.
                        If _position < _rtf.Length AndAlso _rtf(_position) = " "c Then
                            _position += 1
                        End If

                        ProcessControlWord(word, parameter, hasParameter)
                End Select
            End Sub

            ''' <summary>
            ''' Reads the run of letters at _position and leaves _position on the first non-letter.
            ''' Returns an empty string when no letter is there.
            ''' </summary>
            Private Function ReadControlWord() As String
                Dim start As Integer = _position

                While _position < _rtf.Length AndAlso Char.IsLetter(_rtf(_position))
                    _position += 1
                End While

                Return _rtf.Substring(start, _position - start)
            End Function

            ''' <summary>
            ''' Returns at once while skipping, so formatting words inside skipped groups cannot
            ''' change _state. Toggle words switch on with no number or a non-zero one: \b and \b1
            ''' set bold, and \b0 clears it.
            ''' </summary>
            Private Sub ProcessControlWord(word As String, parameter As Integer, hasParameter As Boolean)
                If _skipDestination Then
                    Return
                End If

                Dim key As String = word.ToLowerInvariant()

                Select Case key
                    Case "f"
                        ' Only fonts in the map change the code page; an unknown font number keeps
                        ' the previous one.
                        If hasParameter AndAlso _fontCodePages.ContainsKey(parameter) Then
                            _codePage = _fontCodePages(parameter)
                        End If
                    Case "b"
                        _state.Bold = If(hasParameter, parameter <> 0, True)
                    Case "i"
                        _state.Italic = If(hasParameter, parameter <> 0, True)
                    Case "ul"
                        _state.Underline = If(hasParameter, parameter <> 0, True)
                    Case "ulnone"
                        _state.Underline = False
                    Case "strike"
                        _state.Strike = If(hasParameter, parameter <> 0, True)
                    Case "highlight"
                        If hasParameter Then
                            _state.HighlightIndex = parameter
                        Else
                            _state.HighlightIndex = 0
                        End If
                    Case "qc"
                        _state.Alignment = AlignmentType.Centre
                    Case "qr"
                        _state.Alignment = AlignmentType.Right
                    Case "ql"
                        _state.Alignment = AlignmentType.Left
                    Case "qj"
                        _state.Alignment = AlignmentType.Justified
                    Case "emdash"
                        AppendText("—")
                    Case "endash"
                        AppendText("–")
                    Case "bullet"
                        AppendText("•")
                    Case "lquote"
                        AppendText("‘")
                    Case "rquote"
                        AppendText("’")
                    Case "ldblquote"
                        AppendText(ChrW(&H201C).ToString())
                    Case "rdblquote"
                        AppendText(ChrW(&H201D).ToString())
                    Case "par"
                        EndParagraph()
                    ' \pard resets only alignment. \plain resets the character formatting and
                    ' leaves alignment alone.
                    Case "pard"
                        _state.Alignment = AlignmentType.Left
                    Case "line"
                        AppendText(Environment.NewLine)
                    Case "tab"
                        AppendText(vbTab)
                    Case "u"
                        If hasParameter Then
                            AppendUnicodeCharacter(parameter)
                            ConsumeUnicodeFallback()
                        End If
                    Case "uc"
                        If hasParameter Then
                            _unicodeSkipCount = Math.Max(0, parameter)
                        End If
                    Case "ansicpg"
                        If hasParameter Then
                            _codePage = parameter
                        End If
                    Case "plain"
                        _state.Bold = False
                        _state.Italic = False
                        _state.Underline = False
                        _state.Strike = False
                        _state.HighlightIndex = 0
                    Case "cf"
                        ' Foreground colour is ignored in the markup.
                    Case Else
                        ' Control words that do not contribute to rendering are ignored.
                End Select
            End Sub

            ''' <summary>
            ''' Translates an RTF \fcharset number into a code page for GetEncoding. Charsets 0 and
            ''' 1, and any unlisted number, fall back to _codePage as it stands when the font table
            ''' is read.
            ''' </summary>
            Private Function GetCodePageFromCharset(charset As Integer) As Integer
                Select Case charset
                    Case 0, 1
                        Return _codePage
                    Case 2
                        Return 42
                    Case 77
                        Return 10000
                    Case 128
                        Return 932
                    Case 129
                        Return 949
                    Case 130
                        Return 1361
                    Case 134
                        Return 936
                    Case 136
                        Return 950
                    Case 161
                        Return 1253
                    Case 162
                        Return 1254
                    Case 163
                        Return 1258
                    Case 177
                        Return 1255
                    Case 178
                        Return 1256
                    Case 186
                        Return 1257
                    Case 204
                        Return 1251
                    Case 222
                        Return 874
                    Case 238
                        Return 1250
                    Case 254
                        Return 437
                    Case Else
                        Return _codePage
                End Select
            End Function

            ''' <summary>
            ''' Collects a chain of adjacent \'xx escapes into one byte array before decoding, so a
            ''' character whose bytes are split across escapes in a multi-byte code page decodes as
            ''' one. Example: for "\'e9\'e8" it reads e9, moves 3 places to the backslash, sees the
            ''' apostrophe after it, moves 1 onto it, then reads e8.
            ''' </summary>
            Private Sub ParseHexCharacter()
                Dim bytes As New List(Of Byte)()

                While _position < _rtf.Length AndAlso _rtf(_position) = "'"c
                    ' The apostrophe and both hex digits must lie inside the string.
                    If _position + 2 >= _rtf.Length Then
                        Exit While
                    End If

                    Dim value As Byte
                    If Not Byte.TryParse(_rtf.Substring(_position + 1, 2), NumberStyles.HexNumber, CultureInfo.InvariantCulture, value) Then
                        Exit While
                    End If

                    bytes.Add(value)
                    _position += 3

                    If _position >= _rtf.Length OrElse _rtf(_position) <> "\"c OrElse _position + 1 >= _rtf.Length OrElse _rtf(_position + 1) <> "'"c Then
                        Exit While
                    End If

                    _position += 1
                End While

                ' If the first escape is not valid hex, nothing is collected. Stepping past the
                ' apostrophe leaves the following characters to be read as plain text.
                If bytes.Count > 0 Then
                    ' The bytes are read even while skipping, so _position still moves past them.
                    Dim text As String = GetEncoding(_codePage).GetString(bytes.ToArray())
                    If Not _skipDestination Then AppendText(text)
                Else
                    _position += 1
                End If
            End Sub

            ''' <summary>
            ''' Falls back to 1252 when Encoding.GetEncoding throws ArgumentException for the
            ''' number. Code pages outside the built-in set resolve through the provider that
            ''' Convert registers.
            ''' </summary>
            Private Function GetEncoding(codePage As Integer) As Encoding
                Try
                    Return Encoding.GetEncoding(codePage)
                Catch ex As ArgumentException
                    Return Encoding.GetEncoding(1252)
                End Try
            End Function

            Private Sub AppendUnicodeCharacter(value As Integer)
                Dim codepoint As Integer = value
                If codepoint < 0 Then
                    codepoint += 65536
                End If

                If codepoint >= &HD800 AndAlso codepoint <= &HDFFF Then
                    ' Surrogate halves arrive one at a time and join in the text run.
                    AppendText(ChrW(codepoint).ToString())
                ElseIf codepoint >= 0 AndAlso codepoint <= &H10FFFF Then
                    ' A value above FFFF becomes a surrogate pair, and values outside 0 to 10FFFF
                    ' are dropped.
                    AppendText(Char.ConvertFromUtf32(codepoint))
                End If
            End Sub

            Private Sub ConsumeUnicodeFallback()
                Dim remaining As Integer = _unicodeSkipCount

                While remaining > 0 AndAlso _position < _rtf.Length
                    If _rtf(_position) = " "c Then
                        _position += 1
                        Exit While
                    ElseIf _rtf(_position) = "\"c Then
                        If _position + 1 < _rtf.Length AndAlso _rtf(_position + 1) = "'"c Then
                            If _position + 3 < _rtf.Length Then
                                _position += 4
                            Else
                                _position = _rtf.Length
                            End If
                        Else
                            _position += 1
                        End If
                        remaining -= 1
                    Else
                        _position += 1
                        remaining -= 1
                    End If
                End While
            End Sub

            ''' <summary>
            ''' Extends the last run when its formatting equals _state, and otherwise starts a new
            ''' run. So "a" then "b" typed in bold give "[b]ab[/b]" rather than two bold pairs.
            ''' </summary>
            Private Sub AppendText(text As String)
                If String.IsNullOrEmpty(text) Then
                    Return
                End If

                If _paragraphRuns.Count > 0 Then
                    Dim lastIndex As Integer = _paragraphRuns.Count - 1
                    Dim lastRun As TextRun = _paragraphRuns(lastIndex)

                    If StatesEqual(lastRun.State, _state) Then
                        _paragraphRuns(lastIndex) = New TextRun(lastRun.Text & text, _state)
                        Return
                    End If
                End If

                _paragraphRuns.Add(New TextRun(text, _state))
            End Sub

            ''' <summary>
            ''' Alignment is left out because EndParagraph applies it to the whole paragraph, not to
            ''' each run.
            ''' </summary>
            Private Function StatesEqual(first As RtfState, second As RtfState) As Boolean
                Return first.Bold = second.Bold AndAlso
                       first.Italic = second.Italic AndAlso
                       first.Underline = second.Underline AndAlso
                       first.Strike = second.Strike AndAlso
                       first.HighlightIndex = second.HighlightIndex
            End Function

            ''' <summary>
            ''' An empty paragraph adds a bare newline, so blank lines survive. Otherwise the runs
            ''' are written out, wrapped by the alignment in _state at the moment of the break, and
            ''' the run list is cleared for the next paragraph. Left and justified text get no
            ''' wrapper.
            ''' </summary>
            Private Sub EndParagraph()
                If _paragraphRuns.Count = 0 Then
                    _document.Append(Environment.NewLine)
                    Return
                End If

                Dim paragraphText As String = BuildParagraphText()

                Select Case _state.Alignment
                    Case AlignmentType.Centre
                        _document.Append("[c]")
                        _document.Append(paragraphText)
                        _document.Append("[/c]")
                    Case AlignmentType.Right
                        _document.Append("[r]")
                        _document.Append(paragraphText)
                        _document.Append("[/r]")
                    Case AlignmentType.Justified
                        _document.Append(paragraphText)
                    Case Else
                        _document.Append(paragraphText)
                End Select

                _document.Append(Environment.NewLine)
                _paragraphRuns.Clear()
            End Sub

            Private Function BuildParagraphText() As String
                Dim paragraphBuilder As New StringBuilder()

                For Each run As TextRun In _paragraphRuns
                    paragraphBuilder.Append(FormatRun(run))
                Next

                Return paragraphBuilder.ToString()
            End Function

            ''' <summary>
            ''' Opening tags are written in the order b, i, u, s, h and closing tags in reverse, so
            ''' tags nest. A bold italic run "x" with markup highlight 1 gives
            ''' "[b][i][h1]x[/h1][/i][/b]".
            ''' </summary>
            Private Function FormatRun(run As TextRun) As String
                If String.IsNullOrEmpty(run.Text) Then
                    Return String.Empty
                End If

                Dim builder As New StringBuilder()
                Dim state As RtfState = run.State
                ' The tag number comes from GetMarkupHighlight, not from the RTF colour index; 0
                ' means no highlight tag is written.
                Dim highlightIndex As Integer = GetMarkupHighlight(state.HighlightIndex)

                If state.Bold Then builder.Append("[b]")
                If state.Italic Then builder.Append("[i]")
                If state.Underline Then builder.Append("[u]")
                If state.Strike Then builder.Append("[s]")
                If highlightIndex > 0 Then
                    builder.Append("[h")
                    builder.Append(highlightIndex.ToString(CultureInfo.InvariantCulture))
                    builder.Append("]")
                End If

                builder.Append(run.Text)

                If highlightIndex > 0 Then
                    builder.Append("[/h")
                    builder.Append(highlightIndex.ToString(CultureInfo.InvariantCulture))
                    builder.Append("]")
                End If
                If state.Strike Then builder.Append("[/s]")
                If state.Underline Then builder.Append("[/u]")
                If state.Italic Then builder.Append("[/i]")
                If state.Bold Then builder.Append("[/b]")

                Return builder.ToString()
            End Function

            ''' <summary>
            ''' Looks up the RTF colour index in _colourTable and accepts only exact RGB matches for
            ''' seven colours, returning markup numbers 1 to 7. Index 0, an index past the table,
            ''' the Nothing entry or any other colour gives 0. Example: \highlight2 pointing at
            ''' (144,238,144) returns 2.
            ''' </summary>
            Private Function GetMarkupHighlight(rtfColourIndex As Integer) As Integer
                If rtfColourIndex <= 0 OrElse rtfColourIndex >= _colourTable.Count Then
                    Return 0
                End If
                Dim colour As RtfColour = _colourTable(rtfColourIndex)
                If colour Is Nothing Then
                    Return 0
                End If
                ' Map known colours to highlight indices
                Select Case colour.Red
                    Case 255
                        If colour.Green = 255 AndAlso colour.Blue = 0 Then Return 1 ' Yellow
                        If colour.Green = 192 AndAlso colour.Blue = 203 Then Return 4 ' Pink
                        If colour.Green = 160 AndAlso colour.Blue = 122 Then Return 6 ' Orange
                    Case 144
                        If colour.Green = 238 AndAlso colour.Blue = 144 Then Return 2 ' Light Green
                    Case 64
                        If colour.Green = 224 AndAlso colour.Blue = 208 Then Return 3 ' Turquoise
                    Case 238
                        If colour.Green = 232 AndAlso colour.Blue = 170 Then Return 5 ' Tan
                    Case 135
                        If colour.Green = 206 AndAlso colour.Blue = 250 Then Return 7 ' Light Blue
                End Select
                ' Default: no highlight
                Return 0
            End Function
        End Class
    End Class
End Namespace
