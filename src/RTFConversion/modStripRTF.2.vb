Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Math
Imports LibLorbeto.Compat
Imports LibLorbeto.Globals

Namespace LibLorbeto.RTFConversion

''' <summary>
''' Converts RTF to plain text one regex token at a time. When ConvertFormatting is on it emits [b],
''' [i], [u], [s], [l], [r], [c] and [hN] tags.
''' </summary>
Public Module modStripRTF

    Private Const DoDebug As Boolean = False

    ''' <summary>
    ''' Starts as code page 1252 and is replaced whenever a font maps to another code page. It lives
    ''' at module level, so the next call begins with the last call's code page.
    ''' </summary>
    Private ISO As Encoding

    Private Class StackEntry
        Public Property NumberOfCharactersToSkip() As Integer
        Public Property Ignorable() As Boolean

        Public Sub New(skipCount As Integer, isIgnorable As Boolean)
            NumberOfCharactersToSkip = skipCount
            Ignorable = isIgnorable
        End Sub
    End Class

    Private Initialised As Boolean = False

    Private colKeywords As New clsCollection(Of String)
    Private colSpecialChar As New clsCollection(Of String)
    Private colFormatting As New clsCollection(Of String)

    Private UTF As Encoding = Encoding.Unicode
    Private UTF8 As Encoding = Encoding.UTF8

    Private Sub Init()
        If Not Initialised Then
            Try
                ' Where code page 1252 needs a registered encoding provider this throws. ISO then
                ' stays Nothing, and StripRichTextFormat returns Nothing on every call.
                ISO = Encoding.GetEncoding(1252)
            Catch ex As Exception
                ISO = Nothing
                cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try
            Try
                colKeywords.Clear()
                colSpecialChar.Clear()
                colFormatting.Clear()

                For Each KW As String In Replace(My.Resources.RTFKeywords, vbCrLf, vbLf).Split(vbLf)
                    If KW.Length > 0 Then
                        If Not colKeywords.Contains(KW) Then
                            colKeywords.Add(KW, KW)
                        End If
                    End If
                Next
                ' Each line is "keyword,code[,code[,code]]", and the codes are joined as
                ' characters, so "x,65,66" maps x to "AB". A line without a comma throws, leaving
                ' Initialised False, so the next call clears and reloads all three lists.
                For Each SC As String In Replace(My.Resources.RTFSpecialChar, vbCrLf, vbLf).Split(vbLf)
                    If SC.Trim.Length > 0 Then
                        Dim split() As String
                        split = SC.Split(","c)
                        If split.Length = 4 Then
                            colSpecialChar.Add(ChrW(split(1)) & ChrW(split(2)) & ChrW(split(3)), split(0))
                        ElseIf split.Length = 3 Then
                            colSpecialChar.Add(ChrW(split(1)) & ChrW(split(2)), split(0))
                        Else
                            colSpecialChar.Add(ChrW(split(1)), split(0))
                        End If
                    End If
                Next

                For Each FT As String In Replace(My.Resources.RTFFormattingTags, vbCrLf, vbLf).Split(vbLf)
                    If FT.Trim.Length > 0 Then
                        colFormatting.Add(FT, FT)
                    End If
                Next
                Initialised = True
            Catch ex As Exception
                cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try
        End If
    End Sub

    Private ReadOnly _rtfRegex As New Regex("\\([a-z]{1,32})(-?\d{1,10})?[ ]?|\\'([0-9a-f]{2})|\\([^a-z])|([{}])|[\r\n]+|(.)",
        RegexOptions.IgnoreCase Or RegexOptions.Multiline)

    'This routine will return a Unicode string filtering any formatting keywords not
    'removed by OpenOffice. It will also strip any data between tags specified in a
    'collection 

    'This routine will return a Unicode string, formatting as specified in ditionary A
    Public Function StripRichTextFormat(ByVal cRTF As clsRTF, ByVal inputRtf As String, ByVal ConvertFormatting As Boolean) As String
        ' Open-tag flags, used to close tags at \pard and at the end of the text.
        Dim Bold, Italic, Underline, Strikethrough, Rightalign, Leftalign, Centrealign As Boolean

        'Replace any style sheet settings with a simple line break
        If Not Initialised Then
            Init()
        End If

        If inputRtf Is Nothing Then Return Nothing

        If ISO Is Nothing Then
            cLog.AddAction("ISO is not defined in StripRichTextFormat, which indicates an error setting up the codepage.")
            Return Nothing
        End If

        ' One call per line-ending form after ";}}", so the stylesheet group is found whatever
        ' break the input uses.
        inputRtf = cXML.StripBetweenTagsF(inputRtf, "{\stylesheet", ";}}" & vbCrLf)
        inputRtf = cXML.StripBetweenTagsF(inputRtf, "{\stylesheet", ";}}" & vbCr)
        inputRtf = cXML.StripBetweenTagsF(inputRtf, "{\stylesheet", ";}}" & vbLf)

        Try
            Dim StackHighlightCount As New Stack(Of Integer)

            Dim BracketStack = New Stack(Of StackEntry)()
            Dim Unkn As Boolean = False
            Dim numberOfCharactersToSkip As Integer = 1
            Dim charsLeftToSkip As Integer = 0

            'Use the .NET RegEx class to tokenize the Rich Text Format
            Dim m As Match = _rtfRegex.Match(inputRtf)

            'Parse the RTF into plain text
            Dim Output As New System.Text.StringBuilder

            Dim Charset As Integer = 0
            Dim EncodingID As Integer = 0
            Dim Intval As Integer = 0
            Dim LastEncodingID As Integer = -1
            Dim DoubleByte As Boolean = False
            Dim StringBytes() As Byte
            Dim DoubleByteStack As New Stack(Of Integer)
            Dim TestVal As Integer
            Dim rtfBytes() As Byte
            Dim CharText As String = ""
            ' Only an empty string fails to match; it is returned as is.
            If (Not m.Success) Then
                Return inputRtf
            End If
            ' Charset per font number, keyed by the number as text, used by \f below.
            Dim d As clsCollection(Of Integer) = ExtractCharsets(cRTF, inputRtf)
            Do While m.Success
                'Activate the next line to debug matches
                DebugPrint(m.Value & " " & m.Value.Length)
                Dim keyword As String = m.Groups(1).Value ' Like \par, \b
                Dim param As String = m.Groups(2).Value ' Numeric value like the 24 in \fs24
                Dim hexval As String = m.Groups(3).Value ' Like \'5f
                Dim symbol As String = m.Groups(4).Value ' Any symbol in the text like \{ or \; or newline
                Dim bracket As String = m.Groups(5).Value ' Any { or } symbol
                Dim text As String = m.Groups(6).Value ' Matching text
                If Not String.IsNullOrEmpty(bracket) Then
                    ' got a { or } bracket symbol in the match
                    charsLeftToSkip = 0
                    If bracket = "{" Then
                        ' The new group inherits the current ignorable state, so anything nested
                        ' inside a \* group stays hidden.
                        BracketStack.Push(New StackEntry(numberOfCharactersToSkip, Unkn))
                    ElseIf bracket = "}" Then
                        If BracketStack.Count > 0 Then
                            Dim se = BracketStack.Pop()
                            numberOfCharactersToSkip = se.NumberOfCharactersToSkip
                            Unkn = se.Ignorable
                        Else
                            ' An unmatched "}" is logged and leaves the state unchanged.
                            cLog.AddAction("Stack was empty in RTF converter")
                        End If
                    End If
                ElseIf (Not String.IsNullOrEmpty(symbol)) Then
                    charsLeftToSkip = 0
                    If (symbol = "~") Then
                        'non breaking space
                        If Not Unkn Then
                            ' U+202F, narrow no-break space.
                            Output.Append(ChrW(8239))
                        End If
                    ElseIf "{}\".Contains(symbol) Then
                        If Not Unkn Then
                            Output.Append(symbol)
                        End If
                    ElseIf symbol = "*" Then ' marks destination tags as unknown
                        ' \* hides the rest of the current group; the matching "}" restores the
                        ' previous state.
                        Unkn = True
                    Else
                        ' unescape \, {, and } symbols and add rest to regular output
                        If m.Value.StartsWith("\") Then
                            ' A backslash before a line break is a paragraph break. Other control
                            ' symbols such as \- and \_ produce nothing.
                            If symbol = vbCr Or symbol = vbCrLf Or symbol = vbLf Then ' RTB editor splits paras at crlf NOT CR or LF :(
                                Output.Append(vbCrLf)
                            End If
                        Else
                            DebugPrint(symbol)
                        End If
                    End If
                ElseIf (Not String.IsNullOrEmpty(keyword)) Then
                    charsLeftToSkip = 0
                    ' Got a \par type keyword
                    If (colKeywords.Contains(keyword)) Then
                        'These are conversion keywords for pictures:
                        If keyword = "fldrslt" Then
                            ' Copies the field result up to the next backslash, so "\fldrslt{Link
                            ' text\par}" gives "Link text". If no backslash follows, the length is
                            ' negative and Substring throws.
                            Dim P As String = inputRtf.Substring(m.Index, inputRtf.IndexOf("\", m.Index + 1) - m.Index)
                            P = Replace(P, "\fldrslt{", "")
                            Output.Append(P)
                            Unkn = True
                        Else
                            Unkn = True
                        End If
                    ElseIf keyword = "f" Then
                        DebugPrint(m.Value)
                        ' "\f2 " gives 2. The encoding is only reloaded when the mapped code page
                        ' changes; fonts missing from d keep the current one.
                        Charset = CInt(Val(m.Value.Substring(2)))
                        If d.Contains(Charset.ToString) Then
                            EncodingID = d.ByKey(Charset.ToString)
                            Intval = modCharsets.MapCharSet(cRTF, EncodingID)
                            If Not (Intval = LastEncodingID) Then
                                ISO = Encoding.GetEncoding(Intval)
                                LastEncodingID = Intval
                                Select Case EncodingID
                                    ' RTF \fcharset values of the double-byte East Asian character
                                    ' sets. Their bytes are paired in ExtractUnicode.
                                    Case 128, 129, 130, 134, 136
                                        DoubleByte = True
                                    Case Else
                                        DoubleByte = False
                                End Select
                            End If
                        End If
                    ElseIf colSpecialChar.Contains(keyword) Then
                        Output.Append(colSpecialChar(keyword))
                    ElseIf ConvertFormatting And colFormatting.Contains(keyword) Then
                        If m.Value.StartsWith("\highlight") Then
                            DebugPrint("Highlighting")
                            ' Only one highlight is open at a time: \highlight0 closes it, and any
                            ' other index closes the previous one first. Tag numbers are the
                            ' markup index plus one, so markup colour 0 becomes [h1].
                            Dim Colid As Integer = CInt(Val(Replace(m.Value, "\highlight", "")))
                            If Colid = 0 Then
                                'End highlight
                                If StackHighlightCount.Count > 0 Then
                                    Output.Append("[/h" & StackHighlightCount.Pop & "]")
                                End If
                            Else
                                'Pop any existing highlight:
                                If StackHighlightCount.Count > 0 Then
                                    Output.Append("[/h" & StackHighlightCount.Pop & "]")
                                End If
                                Dim Col As Drawing.Color = GetColour(cRTF, inputRtf, Colid)
                                Dim CI As Integer = GetMarkupColorIndex(cRTF, Col) + 1
                                Output.Append("[h" & CI & "]")
                                StackHighlightCount.Push(CI)
                            End If
                        Else
                            ' Trim removes the delimiter space the regex keeps. Other forms of
                            ' these keywords emit nothing.
                            Select Case m.Value.Trim
                                Case "\b" : Bold = True : Output.Append("[b]")
                                Case "\b0" : Bold = False : Output.Append("[/b]")
                                Case "\i" : Italic = True : Output.Append("[i]")
                                Case "\i0" : Italic = False : Output.Append("[/i]")
                                Case "\ul" : Underline = True : Output.Append("[u]")
                                Case "\ulnone" : Underline = False : Output.Append("[/u]")
                                Case "\strike" : Strikethrough = True : Output.Append("[s]")
                                Case "\strike0" : Strikethrough = False : Output.Append("[/s]")
                                Case "\ql" : Leftalign = True : Output.Append("[l]")
                                Case "\qr" : Rightalign = True : Output.Append("[r]")
                                Case "\qc" : Centrealign = True : Output.Append("[c]")
                            End Select
                        End If
                    ElseIf ConvertFormatting And keyword = "pard" Then
                        'Default alignment:
                        If Leftalign Then Output.Append("[/l]") : Leftalign = False
                        If Rightalign Then Output.Append("[/r]") : Rightalign = False
                        If Centrealign Then Output.Append("[/c]") : Centrealign = False
                    ElseIf keyword = "uc" Then
                        ' Special handling for Unicode chars
                        numberOfCharactersToSkip = Integer.Parse(param)
                    ElseIf keyword = "u" Then
                        ' Got a unicode char
                        ' send back equivalent Unicode char
                        Dim unicodeChar As Integer = Integer.Parse(param)
                        If unicodeChar < 0 Then
                            unicodeChar += 65536
                        End If
                        ' A Unicode value, in a double-byte font as well: one UTF-16 unit, and
                        ' the two halves of a surrogate pair join in Output.
                        Output.Append(ChrW(unicodeChar))
                        charsLeftToSkip = numberOfCharactersToSkip
                    Else
                        If (Unkn) Then
                            ' if a flag is set at this point, we have an un-parsed keyword
                            ' top level keywords always start with a \ and if we get here,
                            ' the WriteText function didn't match on a top level tag.
                            ' If you need to parse any \____ tags, that code goes here.
                        End If
                    End If
                ElseIf (Not String.IsNullOrEmpty(hexval)) Then
                    If charsLeftToSkip > 0 Then
                        charsLeftToSkip -= 1
                    ElseIf (Unkn = False) Then
                        ' "\'e9" gives 233, which code page 1252 turns into "é".
                        TestVal = Convert.ToInt32(Mid(m.Value, 3), 16)
                        If DoubleByte Then
                            'This block is to work out the next code point for a double-byte HD
                            'pair. First see if we're dealing with a gateway value:
                            ExtractUnicode(DoubleByteStack, EncodingID, TestVal, Output)
                        Else
                            DebugPrint("Converting " & m.Value & " using charset " & EncodingID & " and encoding " & Intval)
                            rtfBytes = New Byte() {CByte(TestVal)}
                            Try
                                StringBytes = Encoding.Convert(ISO, UTF, rtfBytes)
                                CharText = UTF.GetString(StringBytes)
                                Output.Append(CharText)
                            Catch ex As Exception
                                Throw
                            End Try
                        End If
                    End If
                ElseIf (Not String.IsNullOrEmpty(text)) Then
                    If (charsLeftToSkip > 0) Then
                        charsLeftToSkip -= 1
                    Else
                        If (Unkn = False) Then
                            Output.Append(text)
                        End If
                    End If
                End If

                m = m.NextMatch()
            Loop

            Dim ResultText As String = Output.ToString

            ' Tags still open at the end are closed here in a fixed order. Alignment tags are
            ' closed only when one of these four or a highlight is also open.
            If Bold Or Italic Or Underline Or Strikethrough Or StackHighlightCount.Count > 0 Then
                ResultText = cText.RemoveCRLFFromEndF(ResultText)
                If Bold Then ResultText &= "[/b]"
                If Italic Then ResultText &= "[/i]"
                If Underline Then ResultText &= "[/u]"
                If Strikethrough Then ResultText &= "[/s]"
                If Leftalign Then ResultText &= "[/l]"
                If Rightalign Then ResultText &= "[/r]"
                If Centrealign Then ResultText &= "[/c]"
                While StackHighlightCount.Count > 0
                    ResultText &= "[/h" & StackHighlightCount.Pop & "]"
                End While
                ResultText &= vbLf
            End If
            ' Trim also drops leading and trailing spaces and line breaks from the converted text
            ' itself.
            ResultText = ResultText.Trim
            Return ResultText
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Pairs double-byte values. A value above 128 with nothing pending (other than a Shift-JIS
    ''' half-width katakana) is held as a lead byte, and
    ''' the next value is decoded together with it. A value of 128 or less with nothing pending
    ''' decodes alone. Example: \'82 is held, then \'a0 decodes bytes 82 A0 as one character.
    ''' Conversion failures are swallowed and drop the character. A held value above 255 makes CByte
    ''' throw on the next value.
    ''' </summary>
    Private Sub ExtractUnicode(ByRef DBStack As Stack(Of Integer), ByVal CurrentCharset As Integer, ByVal Intval As Integer, ByVal SB As System.Text.StringBuilder)
        'This routine is only called where the charset is a DB charset
        Dim rtfBytes As Byte()
        Dim StringBytes As Byte()
        Dim CharText As String = ""
        Try
            'Process the value - is this a gateway value, or a true unicode char?
            If DBStack.Count > 0 Then
                'We have a DBstack, so this is the second half of a char, so 
                Dim Val As Integer = DBStack.Pop
                rtfBytes = {CByte(Val), CByte(Intval)}
                Try
                    StringBytes = Encoding.Convert(ISO, UTF, rtfBytes)
                    CharText = UTF.GetString(StringBytes)
                    SB.Append(CharText)
                Catch ex As Exception
                End Try
            ElseIf Intval <= 128 OrElse (CurrentCharset = 128 AndAlso Intval >= &HA1 AndAlso Intval <= &HDF) Then
                'This handles any outliers where the value is one byte in a double-byte string,
                'Shift-JIS (charset 128) half-width katakana among them:
                rtfBytes = {CByte(Intval)}
                Try
                    StringBytes = Encoding.Convert(ISO, UTF, rtfBytes)
                    CharText = UTF.GetString(StringBytes)
                    SB.Append(CharText)
                Catch ex As Exception
                End Try
            Else
                'Stack the value until we get the next pair
                DBStack.Push(Intval)
            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub

    Private Sub DebugPrint(ByVal Text As String)
    End Sub

End Module
End Namespace
