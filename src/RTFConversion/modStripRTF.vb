Imports System.Drawing
Imports System.Text
Imports System.Text.RegularExpressions

Imports LibLorbeto.Compat
Imports LibLorbeto.Globals

Namespace LibLorbeto.RTFConversion
''' <summary>
''' Converts RTF to text with [b], [i], [u], [s], [l], [r], [c] and [hN] markup. The lookup tables
''' and the ISO encoding are module-level state shared by every call. An \f keyword replaces ISO,
''' and the replacement is still in place when the next call starts.
''' </summary>
Friend Module modStripRTF

    Private Const DoDebug As Boolean = False

    Private Class StackEntry
        Property NumberOfCharactersToSkip As Integer
        Property Ignorable As Boolean

        Public Sub New(numberOfCharactersToSkip As Integer, ignorable As Boolean)
            Me.NumberOfCharactersToSkip = numberOfCharactersToSkip
            Me.Ignorable = ignorable
        End Sub
    End Class

    ''' <summary>
    ''' None and Justified write no markup when opened or closed, and no keyword here sets
    ''' Justified.
    ''' </summary>
    Private Enum eAlignment
        None
        Left
        Right
        Centre
        Justified
    End Enum

    '************************************************************************
    ' Name:    StripRichTextFormat
    ' Purpose: Strips out all RTF formatting and returns clean text
    '************************************************************************

    Private ReadOnly _rtfRegex As New Regex(
        "\\([a-z]{1,32})(-?\d{1,10})?[ ]?|\\'([0-9a-f]{2})|\\([^a-z])|([{}])|[\r\n]+|(.)",
        RegexOptions.IgnoreCase Or RegexOptions.Multiline)

    ''' <summary>
    ''' Decodes \'hh bytes and double-byte pairs. It starts as code page 1252; if that cannot be
    ''' created it stays Nothing and every conversion returns Nothing.
    ''' </summary>
    Private ISO As System.Text.Encoding
    ''' <summary>
    ''' Set only after all three tables load, so a load failure makes the next call try again.
    ''' Failing to create code page 1252 does not stop it being set.
    ''' </summary>
    Private Initialised As Boolean = False
    ''' <summary>
    ''' Destination keywords whose group content is discarded.
    ''' </summary>
    Private colKeywords As New clsCollection(Of String)
    ''' <summary>
    ''' Control words replaced by fixed text, keyed by the word name.
    ''' </summary>
    Private colSpecialChar As New clsCollection(Of String)
    ''' <summary>
    ''' Control words turned into markup, used only when ConvertFormatting is True.
    ''' </summary>
    Private colFormatting As New clsCollection(Of String)

    ' Unicode variables
    Private UTF As Text.Encoding = Text.Encoding.Unicode
    Private UTF8 As Text.Encoding = Text.Encoding.UTF8

    ''' <summary>
    ''' Loads the lookup tables from resources once. Each resource has CRLF folded to LF before
    ''' splitting, so either line ending works.
    ''' </summary>
    Private Sub Init()

        If Initialised = False Then

            ' Set up your code pages and encodings here

            Try
                ' Code page 1252, from the shared VB6TextEncoding that registers the code-pages
                ' provider; an error is logged and ISO left Nothing.
                ISO = VB6TextEncoding
            Catch ex As Exception
                ISO = Nothing
                cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
            End Try

            ' Read the lookup data from resources

            Try

                Dim astrUnicodeValues() As String


                ' Cleared first because a failed earlier attempt may have left them partly filled.
                colKeywords.Clear()
                colSpecialChar.Clear()
                colFormatting.Clear()

                ' Read in RTF Keywords
                For Each strLine As String In Replace(CStr(My.Resources.RTFKeywords), vbCrLf, vbLf).Split(vbLf)
                    If strLine.Length > 0 Then
                        ' Duplicate lines are skipped so each keyword is stored once.
                        If colKeywords.Contains(strLine) = False Then
                            colKeywords.Add(strLine, strLine)
                        End If
                    End If
                Next

                ' Read in special char table
                For Each strLine As String In Replace(CStr(My.Resources.RTFSpecialChar), vbCrLf, vbLf).Split(vbLf)

                    If strLine.Trim.Length > 0 Then

                        ' This line is ok
                        astrUnicodeValues = strLine.Split(","c)

                        ' Each line is the word name followed by one to three decimal character
                        ' codes, e.g. "name,13,10" stores ChrW(13) & ChrW(10) under "name". A line
                        ' with more than four fields falls to the last branch and keeps only the
                        ' first code. A line with no comma or a non-numeric code throws; the outer
                        ' Catch logs it and Initialised stays False.
                        If astrUnicodeValues.Length = 4 Then

                            ' Add 3 byte/DBCS character representations
                            colSpecialChar.Add(ChrW(CInt(astrUnicodeValues(1))) & ChrW(CInt(astrUnicodeValues(2))) & ChrW(CInt(astrUnicodeValues(3))), astrUnicodeValues(0))

                        ElseIf astrUnicodeValues.Length = 3 Then

                            ' Add 2 byte/DBCS character representations
                            colSpecialChar.Add(ChrW(CInt(astrUnicodeValues(1))) & ChrW(CInt(astrUnicodeValues(2))), astrUnicodeValues(0))

                        Else

                            ' Add 1 byte/SBCS character representations

                            colSpecialChar.Add(ChrW(CInt(astrUnicodeValues(1))), astrUnicodeValues(0))

                        End If

                    End If

                Next

                ' Read in formatting tag table
                For Each strLine As String In Replace(CStr(My.Resources.RTFFormattingTags), vbCrLf, vbLf).Split(vbLf)

                    If strLine.Trim.Length > 0 Then
                        colFormatting.Add(strLine, strLine)
                    End If

                Next

                Initialised = True

            Catch ex As Exception
                cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
            End Try

        End If

    End Sub


    Public Function StripRichTextFormat(cRTF As clsRTF, inputRtf As String, ConvertFormatting As Boolean) As String

        Dim colCharsets As clsCollection(Of Integer)
        Dim intMappedCharSet As Integer
        ' -1 matches no code page, so the first \f that maps to a known font always sets the
        ' encoding.
        Dim intCurrentMappedCharSet As Integer = -1
        Dim BoldActive As Boolean
        Dim itlActive As Boolean
        Dim UlActive As Boolean
        Dim StrikeActive As Boolean
        Dim CurrentAlignment As eAlignment

        If Initialised = False Then Init()

        If inputRtf Is Nothing Then Return Nothing

        If ISO Is Nothing Then
            cLog.AddAction("ISO is not defined in StripRichTextFormat.")
            Return Nothing
        End If

        ' NBSP to SP
        inputRtf = inputRtf.Replace(ChrW(&HA0), " "c)

        ' Strip out any tagged sections
        CurrentAlignment = eAlignment.None

        ' Some stylesheets are causing trouble...

        inputRtf = cXML.StripBetweenTagsF(inputRtf, "{\stylesheet", ";}}" & vbCrLf)
        ' The stylesheet group is removed for each line ending that may follow its closing ";}}".
        inputRtf = cXML.StripBetweenTagsF(inputRtf, "{\stylesheet", ";}}" & vbCr)
        inputRtf = cXML.StripBetweenTagsF(inputRtf, "{\stylesheet", ";}}" & vbLf)

        Try

            ' Holds the number of the open [hN] tag. There is at most one, because opening a new
            ' highlight closes the previous one first.
            Dim ColorStack As New Stack(Of Integer)
            Dim DBStack As New Stack(Of StackEntry)
            Dim ignoreBlock As Boolean = False
            Dim unicodeCharCount = 1
            Dim unicodeSkipCount = 0
            ' Parse RTF into more manageable form
            Dim match As Match = _rtfRegex.Match(inputRtf)

            ' Build output
            Dim sb As New StringBuilder

            ' RTFCharSet is the font number from \f; CheckPage is that font's \fcharset value, not
            ' a code page.
            Dim RTFCharSet As Integer = 0
            Dim CheckPage As Integer = 0
            Dim unicodeDBC As Boolean = False
            ' Holds a lead byte above 128 until its trail byte arrives.
            Dim DoubleByteStack As New Stack(Of Integer)
            Dim strTmp As String = ""

            ' Only an empty string fails to match, because the last alternatives accept any single
            ' character or any run of line breaks.
            If Not match.Success Then
                Return inputRtf
            End If

            ' Extract charsets
            colCharsets = modCharsets.ExtractCharsets(cRTF, inputRtf)

            Dim tagName As String
            Dim tagParam As String
            Dim hexValue As String
            Dim specialCharacter As String
            Dim ctrl As String
            Dim chr As String
            Dim strLng As String
            Dim str As String
            Dim idx As Integer
            Dim lngValue As Integer
            Dim iPos As Integer
            Dim intErrorVal As Integer

            While match.Success

                ' Exactly one kind of group is filled per match. Groups 1 and 2 hold a control
                ' word and its optional signed parameter, with one trailing space consumed as
                ' delimiter. Group 3 holds the two hex digits of \'hh, 4 an escaped non-letter, 5
                ' a brace and 6 any other character. Runs of line breaks fill no group and are
                ' dropped.
                tagName = match.Groups(1).Value
                tagParam = match.Groups(2).Value
                hexValue = match.Groups(3).Value
                specialCharacter = match.Groups(4).Value
                ctrl = match.Groups(5).Value
                chr = match.Groups(6).Value

                If Not String.IsNullOrEmpty(ctrl) Then

                    ' Push/pop the stack when we hit curly braces and reset the ignorable flag
                    ' In .Net strings are immutable, so when we assign things to a new object (even 
                    ' from "pop()" we are copying by reference.  Therefore, every time we push a change
                    ' to the current ignorable flag, we have to create a new flag

                    unicodeSkipCount = 0

                    If ctrl = "{" Then

                        ' Push
                        DBStack.Push(New StackEntry(unicodeCharCount, ignoreBlock))

                    ElseIf ctrl = "}" Then

                        ' Pop
                        If DBStack.Count > 0 Then

                            Dim PoppedEntry As StackEntry = DBStack.Pop

                            unicodeCharCount = PoppedEntry.NumberOfCharactersToSkip
                            ignoreBlock = PoppedEntry.Ignorable

                        Else

                            ' An unmatched "}" is logged and otherwise ignored, leaving the
                            ' current state in place.
                            cLog.AddAction("Stack was empty in RTF converter")

                        End If

                    End If

                ElseIf Not String.IsNullOrEmpty(specialCharacter) Then

                    unicodeSkipCount = 0

                    Select Case specialCharacter

                        Case "~"

                            ' \~ becomes U+202F. An NBSP already in the input text was turned into
                            ' a plain space above.
                            If Not ignoreBlock Then sb.Append(ChrW(&H202F))

                        Case "{", "}", "\"

                            If Not ignoreBlock Then sb.Append(specialCharacter)

                        Case "*"

                            ' Everything until the closing "}" is discarded. The outer state was
                            ' saved on the "{", so it returns then.
                            ignoreBlock = True

                        Case Else

                            ' Only an escaped CR or LF, the RTF paragraph form, writes a line
                            ' break. Other escaped symbols such as \- and \_ produce nothing.
                            If match.Value.StartsWith("\") Then
                                Select Case specialCharacter
                                    Case vbCr, vbCrLf, vbLf

                                        sb.Append(vbCrLf)

                                End Select

                            End If

                    End Select

                ElseIf Not String.IsNullOrEmpty(tagName) Then

                    unicodeSkipCount = 0

                    ' We're in a RTF tag - see if the tag is a known one
                    If tagName = "highlight" Then

                        ' Found background color  
                        If ConvertFormatting Then

                            ' A missing parameter counts as 0, which only closes the open
                            ' highlight.
                            idx = CInt(If(String.IsNullOrEmpty(tagParam), 0, Val(tagParam)))

                            If idx = 0 Then

                                ' Close current
                                If ColorStack.Count > 0 Then
                                    ' Closing existing tag
                                    sb.Append("[/h" & ColorStack.Pop & "]") '\highlight0 (this is followed by a space character)
                                End If

                            Else

                                ' Open new tag
                                If ColorStack.Count > 0 Then
                                    ' Closing existing tag
                                    sb.Append("[/h" & ColorStack.Pop & "]")
                                End If

                                Dim int As Integer
                                Dim colorCode As Color

                                colorCode = modColourTable.GetColour(cRTF, inputRtf, idx)

                                ' Get a color tag
                                int = modMarkupRoutines.GetMarkupColorIndex(cRTF, colorCode) + 1

                                ' Markup numbers are the markup colour index plus one, so index 0
                                ' becomes "[h1]".
                                sb.Append("[h" & int & "]")

                                ColorStack.Push(int)

                            End If

                        End If

                    ElseIf colKeywords.Contains(tagName) Then

                        ' These tags are to be ignored
                        Try

                            ' For a field result, the text between "\fldrslt{" and the next "\" is
                            ' taken, or up to the next "}" if that gives nothing. It is cut at its
                            ' first "}" and written out before the group is skipped.
                            If tagName = "fldrslt" Then
                                ' Some times the first bit of text for fldref is missing
                                ' but it is in another keyword - there is no closing byte
                                str = inputRtf.Substring(match.Index)
                                strLng = cXML.ExtractBetweenTags(str, "\fldrslt{", "\")
                                If strLng.Length = 0 Then strLng = cXML.ExtractBetweenTags(str, "\fldrslt{", "}")
                                iPos = strLng.IndexOf("}")
                                If iPos > 0 Then
                                    strLng = strLng.Substring(0, iPos)
                                End If
                                sb.Append(strLng)
                            End If

                            ' Every listed keyword, fldrslt included, discards the rest of its
                            ' group until the closing "}".
                            ignoreBlock = True

                        Catch ex As Exception
                            cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
                        End Try

                    ElseIf tagName = "f" Then
                        ' The f keyword will tell us what charset is being used
                        RTFCharSet = Val(tagParam)

                        ' Expand the charset to the code page
                        If colCharsets.Contains(RTFCharSet.ToString) Then

                            ' colCharsets keys are font numbers as text, so a font missing from it
                            ' leaves the encoding unchanged. CheckPage keeps the \fcharset value
                            ' for the DBCS test below, while intMappedCharSet is the code page.
                            CheckPage = colCharsets.ByKey(RTFCharSet.ToString)
                            intMappedCharSet = modCharsets.MapCharSet(cRTF, CheckPage)

                            ' The encoding is rebuilt only when the code page changes. MapCharSet
                            ' returns 0 for unlisted charsets, which GetEncoding treats as the
                            ' runtime's default encoding. A code page the runtime cannot supply
                            ' throws out of the whole conversion.
                            If intMappedCharSet <> intCurrentMappedCharSet Then

                                ' Encoding Scheme
                                ISO = System.Text.Encoding.GetEncoding(intMappedCharSet)
                                intCurrentMappedCharSet = intMappedCharSet

                                Select Case CheckPage

                                    Case 128, 129, 130, 134, 136 '932, 949, 1361, 936, 950
                                        ' DBCS
                                        unicodeDBC = True

                                    Case Else
                                        ' SBCS
                                        unicodeDBC = False

                                End Select

                            End If

                        End If

                    ElseIf colSpecialChar.Contains(tagName) Then

                        ' Replace this tag with a unicode character, unless its group is ignored
                        If Not ignoreBlock Then sb.Append(colSpecialChar.ByKey(tagName))

                        ' Close any pending alignment at the end of a paragraph
                        If tagName = "par" AndAlso Not ignoreBlock Then ClosePendingAlignment(sb, CurrentAlignment)

                    ElseIf ConvertFormatting AndAlso colFormatting.Contains(tagName) AndAlso Not ignoreBlock Then

                        ' Convert the formatting tag to markup
                        Select Case tagName.ToLower

                            ' No parameter, or any value but "0", turns the style on. A tag is
                            ' written for every occurrence, even when the state does not change.
                            Case "b"
                                BoldActive = (tagParam <> "0")
                                sb.Append(If(BoldActive, "[b]", "[/b]"))

                            Case "i"
                                itlActive = (tagParam <> "0")
                                sb.Append(If(itlActive, "[i]", "[/i]"))

                            Case "ul"
                                UlActive = (tagParam <> "0")
                                sb.Append(If(UlActive, "[u]", "[/u]"))

                            Case "ulnone"
                                UlActive = False
                                sb.Append("[/u]")

                            Case "strike"
                                StrikeActive = (tagParam <> "0")
                                sb.Append(If(StrikeActive, "[s]", "[/s]"))

                            ' A tag is written only when the alignment changes.
                            Case "ql"
                                SetAlignment(CurrentAlignment, eAlignment.Left, sb)

                            Case "qr"
                                SetAlignment(CurrentAlignment, eAlignment.Right, sb)

                            Case "qc"
                                SetAlignment(CurrentAlignment, eAlignment.Centre, sb)

                        End Select

                    ElseIf Not ConvertFormatting OrElse tagName <> "pard" Then

                        Select Case tagName

                            Case "uc"

                                ' Number of fallback characters after a unicode character
                                unicodeCharCount = Integer.Parse(tagParam)

                            Case "u"

                                ' Found a unicode character
                                lngValue = Integer.Parse(tagParam)

                                ' If its negative, then add 65536
                                If lngValue < 0 Then lngValue += 65536

                                ' A Unicode value, in a double-byte font as well: one UTF-16
                                ' unit, and the two halves of a surrogate pair join in sb.
                                If Not ignoreBlock Then sb.Append(ChrW(lngValue))

                                ' Skip the fallback characters that follow
                                unicodeSkipCount = unicodeCharCount

                        End Select

                    End If

                ElseIf Not String.IsNullOrEmpty(hexValue) Then

                    If unicodeSkipCount > 0 Then

                        unicodeSkipCount -= 1

                    Else

                        If Not ignoreBlock Then

                            intErrorVal = Convert.ToInt32(match.Groups(3).Value, 16)

                            ' If we are in the double byte characters, process them here
                            If unicodeDBC Then

                                ' A lead byte waits in DoubleByteStack and is decoded together
                                ' with the next byte.
                                ExtractUnicode(DoubleByteStack, CheckPage, intErrorVal, sb)

                            Else

                                ' Decoded with the current font's code page, e.g. \'e9 gives "é"
                                ' under code page 1252.
                                Dim bytes() As Byte = {CByte(intErrorVal)}
                                Dim unicodeBytes() As Byte = Text.Encoding.Convert(ISO, UTF, bytes)
                                strTmp = UTF.GetString(unicodeBytes)

                                sb.Append(strTmp)

                            End If

                        End If

                    End If

                ElseIf Not String.IsNullOrEmpty(chr) Then

                    If unicodeSkipCount > 0 Then
                        unicodeSkipCount -= 1
                    Else

                        If Not ignoreBlock Then

                            sb.Append(chr)

                        End If

                    End If

                End If

                match = match.NextMatch()

            End While

            ' Styles still open at the end are closed in the fixed order bold, italic, underline,
            ' strike, then alignment.
            If BoldActive Then sb.Append("[/b]")
            If itlActive Then sb.Append("[/i]")
            If UlActive Then sb.Append("[/u]")
            If StrikeActive Then sb.Append("[/s]")
            ClosePendingAlignment(sb, CurrentAlignment)

            Dim res As String

            res = cText.RemoveCRLFFromEndF(sb.ToString())

            ' Close any hangling colour tags
            While ColorStack.Count > 0

                res &= "[/h" & ColorStack.Pop & "]"

            End While

            ' Add a closing LF for good luck
            res &= vbLf

            ' Trim the completed text
            res = res.Trim

            ' Add extra closing line feeds after closing align tags

            For Each strTag As String In {"l", "r", "c"}

                ' Start tags
                res = Replace(res, " " & vbLf & vbLf & "[/" & strTag & "]", vbLf & vbLf & "[/" & strTag & "]")
                ' Drops a space left at the end of the last line inside an alignment block, e.g.
                ' "text " & vbLf & "[/c]" becomes "text" & vbLf & "[/c]".
                res = Replace(res, " " & vbLf & "[/" & strTag & "]", vbLf & "[/" & strTag & "]")

                ' Tidy up blank lines inside markup tags
                res = modMarkupRoutines.TidyMarkupTagFormatting(cRTF, res, "[/" & strTag & "]")

                ' Trailing spaces
                res = Replace(res, "[" & strTag & "] ", "[" & strTag & "]")
                ' E.g. "[/c] [l]" becomes "[/c][l]".
                res = Replace(res, "[/" & strTag & "] [", "[/" & strTag & "][")

                ' End tags
                res = Replace(res, "[/" & strTag & "]" & vbLf & vbLf, "[/" & strTag & "]" & vbLf)

            Next

            Return res

        Catch ex As Exception

            ' Rethrown without logging, so the caller decides how to report parse and encoding
            ' errors.
            Throw

        End Try

    End Function

    ''' <summary>
    ''' Writes the close tag for the open alignment and resets the caller's state to None.
    ''' </summary>
    Private Sub ClosePendingAlignment(SB As StringBuilder, ByRef CurrentAlignment As eAlignment)

        Select Case CurrentAlignment

            Case eAlignment.Left
                SB.Append("[/l]")

            Case eAlignment.Right
                SB.Append("[/r]")

            Case eAlignment.Centre
                SB.Append("[/c]")

        End Select

        CurrentAlignment = eAlignment.None

    End Sub

    ''' <summary>
    ''' Closes the open alignment before opening the new one. When a \par from the special-character
    ''' table resets the state to None, each paragraph that repeats \qc gets its own [c]...[/c]
    ''' pair.
    ''' </summary>
    Private Sub SetAlignment(ByRef CurrentAlignment As eAlignment,
                             NewAlignment As eAlignment, SB As StringBuilder)

        If CurrentAlignment <> NewAlignment Then
            ClosePendingAlignment(SB, CurrentAlignment)
            Select Case NewAlignment

                Case eAlignment.Left
                    SB.Append("[l]")

                Case eAlignment.Right
                    SB.Append("[r]")

                Case eAlignment.Centre
                    SB.Append("[c]")

            End Select

            CurrentAlignment = NewAlignment
        End If

    End Sub

    ''' <summary>
    ''' Extract double byte characters from the RTF data and convert them to
    ''' Unicode to put into the SB StringBuilder
    ''' </summary>
    ''' <param name="DBStack">Stack used to store double byte characters</param>
    ''' <param name="CurrentCharset">Character set to use to decode the double byte characters</param>
    ''' <param name="Intval">Integer containing the codepoint to process</param>
    ''' <param name="SB">StringBuilder that will contain the Unicode data</param>
    ''' <remarks></remarks>
    Private Sub ExtractUnicode(ByRef DBStack As Stack(Of Integer),
                               CurrentCharset As Integer,
                               Intval As Integer, SB As StringBuilder)
        Dim boxedBytes() As Byte
        Dim unicodeBytes() As Byte
        Dim strTmp As String = ""
        Try

            ' With a lead byte pending, this value becomes its trail byte whatever it is.
            ' Otherwise values up to 128, and Shift-JIS (charset 128) half-width katakana A1 to DF,
            ' are decoded alone, and larger ones wait as lead bytes.
            If DBStack.Count > 0 Then

                ' We have an upper byte to convert...
                Dim lvalb = DBStack.Pop

                ' Add this byte to the stack - a unicode character
                ' should be represented by 2 bytes
                boxedBytes = {CByte(lvalb), CByte(Intval)}

                ' Convert to Unicode from the selected charset
                unicodeBytes = System.Text.Encoding.Convert(ISO, UTF, boxedBytes)

                ' Get unicode string
                strTmp = UTF.GetString(unicodeBytes)

                ' and tack it on to our existing text
                SB.Append(strTmp)

            Else

                ' Only have one bit of data - if ANSII it will be pushed to the stack
                ' to be picked up by the next unicode character, anything else gets passed as is

                If Intval <= 128 OrElse (CurrentCharset = 128 AndAlso Intval >= &HA1 AndAlso Intval <= &HDF) Then

                    ' Value is ANSII
                    boxedBytes = {CByte(Intval)}

                    unicodeBytes = System.Text.Encoding.Convert(ISO, UTF, boxedBytes)

                    strTmp = UTF.GetString(unicodeBytes)

                    SB.Append(strTmp)

                Else

                    ' Store the number on the stack
                    DBStack.Push(Intval)

                End If

            End If

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Prints only when DoDebug is True, so with the constant False, calls do nothing.
    ''' </summary>
    Private Sub DebugPrint(Text As String)
        If DoDebug Then
            Debug.Print(Text)
        End If
    End Sub

End Module
End Namespace
