' Gathers stateless string helpers for searching, trimming, quote handling, line-break
' normalising, cleaning, counting and splitting text. The only shared state is the double-quote
' character and a few character-array fields that no method here reassigns; the trimming helpers
' hand these to the framework's Trim family. Positions from the InStr-based helpers are 1-based,
' with 0 meaning not found, and the regex-based finders add 1 to Match.Index so their locations
' use the same base. Many methods have a regex version and a second loop- or InStr-based version
' named with Old or _old, and the pairs can differ on edge cases such as overlapping matches.
' Error handling varies: some methods log through cLog.AddAction and return a default, some return
' the input unchanged, and a few log and rethrow.
Imports System.Text
Imports LibLorbeto.ConstPublic
Imports LibLorbeto.Compat.CompatStd
Imports LibLorbeto.Compat.modCompatGlobals
Imports LibLorbeto.Globals.modGlobals

Namespace LibLorbeto
Public Class clsText
    ''' <summary>
    ''' Read by the add, remove and trim quote helpers; set once from ascii_DblQuote when the
    ''' instance is created.
    ''' </summary>
    Dim DblQuote As Char = ascii_DblQuote

    ''' <summary>
    ''' A one-element Char array whose only element keeps its default value, the null character, so
    ''' TrimEnd(NullCharArr) in TrimNull strips trailing null characters.
    ''' </summary>
    Private NullCharArr(0) As Char
    ''' <summary>
    ''' Holds both LF and CR, so Trim or TrimStart with it drops any mix of the two at the ends: a
    ''' CRLF, an LFCR and a lone LF all go.
    ''' </summary>
    Private CRLFArr() As Char = {vbLf, vbCr}
    Private CRArr() As Char = {vbCr}
    Private LFArr() As Char = {vbLf}

    ''' <summary>
    ''' Runs one regex per word in colWords, optionally ignoring case, and returns every match as a
    ''' clsTextMatch with a 1-based Loc, its length and the matched text. Results are grouped by
    ''' word in collection order, and within a word in text order, so the collection is not sorted
    ''' by Loc. A span matched by two words is reported twice.
    ''' </summary>
    Public Function GetWordLocations(strText As String, ByVal colWords As clsCollection(Of String), ByVal MatchCase As Boolean) As clsCollection(Of clsTextMatch)
        Dim col As New clsCollection(Of clsTextMatch)
        Dim opt As RegularExpressions.RegexOptions

        If MatchCase = False Then
            opt = opt Or RegularExpressions.RegexOptions.IgnoreCase
        End If

        For intIndex As Integer = colWords.FirstIndex To colWords.LastIndex
            Dim word As String = System.Text.RegularExpressions.Regex.Escape(colWords.Item(intIndex))
            ' Regex.Escape makes the word literal, and the optional apostrophe plus one letter or
            ' digit lets a word match with a short suffix. For "cat" the pattern matches "cat",
            ' "cats" and "cat's" in full, so Len covers the suffix. It does not match "catty",
            ' because after one extra letter a word boundary must follow.
            Dim RegX As New System.Text.RegularExpressions.Regex("(\b)" & word & "('?[A-Za-z0-9]?)(\b)", opt)
            Dim matches As System.Text.RegularExpressions.MatchCollection = RegX.Matches(strText)
            ' Iterate through each match found
            For Each m As System.Text.RegularExpressions.Match In matches
                Dim tm As New clsTextMatch
                ' Match.Index is 0-based; adding 1 gives the same base as InStr, so Loc can be
                ' compared directly with SubstringLocation results or passed to Mid.
                tm.Loc = m.Index + 1
                tm.Len = m.Length
                tm.strMatch = m.Value
                col.Add(tm)
            Next
        Next
        Return col
    End Function


    ''' <summary>
    ''' Works like GetWordLocations, but the escaped word is the whole pattern, with no word
    ''' boundaries and no suffix. It therefore also finds the word inside longer words, and Len
    ''' equals the word's length.
    ''' </summary>
    Public Function GetPlainWordLocations(strText As String, ByVal colWords As clsCollection(Of String), ByVal MatchCase As Boolean) As clsCollection(Of clsTextMatch)
        Dim col As New clsCollection(Of clsTextMatch)
        Dim opt As RegularExpressions.RegexOptions

        If MatchCase = False Then
            opt = opt Or RegularExpressions.RegexOptions.IgnoreCase
        End If

        For intIndex As Integer = colWords.FirstIndex To colWords.LastIndex
            Dim word As String = System.Text.RegularExpressions.Regex.Escape(colWords.Item(intIndex))
            ' For "cat" in "concatenate" this finds a match at Loc 4, which GetWordLocations would
            ' skip.
            Dim RegX As New System.Text.RegularExpressions.Regex(word, opt)
            Dim matches As System.Text.RegularExpressions.MatchCollection = RegX.Matches(strText)
            ' Iterate through each match found
            For Each m As System.Text.RegularExpressions.Match In matches
                Dim tm As New clsTextMatch
                tm.Loc = m.Index + 1
                tm.Len = m.Length
                tm.strMatch = m.Value
                col.Add(tm)
            Next
        Next
        Return col
    End Function

    ''' <summary>
    ''' VB's &amp; treats a Nothing operand as an empty string, so JoinStrings(Nothing, "a") returns
    ''' "a".
    ''' </summary>
    Public Function JoinStrings(str1 As String, str2 As String) As String
        Dim strAdded As String = ""
        Try
            strAdded = str1 & str2
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
        Return strAdded
    End Function


    Public Function ReplaceFirst(strBody As String, Lookfor As String, ReplaceWith As String) As String
        Dim intStart As Integer
        ' The search ignores case, and intStart is 1-based. For strBody "abcXYdef" and Lookfor
        ' "xy", intStart is 4, so the prefix is the first 3 characters, "abc". The tail starts at
        ' 0-based index 4 + 2 - 1 = 5, giving "abc" & ReplaceWith & "def". When Lookfor is absent,
        ' strBody comes back unchanged.
        intStart = SubstringLocation(strBody, Lookfor, 1)
        If intStart > 0 Then
            Dim sb As New System.Text.StringBuilder
            sb.Append(strBody.Substring(0, intStart - 1))
            sb.Append(ReplaceWith)
            sb.Append(strBody.Substring(intStart + Len(Lookfor) - 1))
            Return sb.ToString
        Else
            Return strBody
        End If
    End Function

    Public Function ToUpper(strSrc As String) As String
        Return strSrc.ToUpper
    End Function

    Public Function ToLower(strSrc As String) As String
        Return strSrc.ToLower
    End Function

    ''' <summary>
    ''' Wraps the text in straight double quotes without escaping any quotes already inside;
    ''' AddQuotes returns the same result.
    ''' </summary>
    Public Function AddDoubleQuotes(ByVal BareString As String) As String
        Return DblQuote & BareString & DblQuote
    End Function

    ''' <summary>
    ''' Converts 'quoted phrases' to "quoted phrases".
    ''' </summary>
    Public Function FixDialogueQuotes(ByVal sceneText As String) As String
        ' The lookbehind and lookahead require the quote pair to sit at a line edge or beside a
        ' non-alphanumeric character, so an apostrophe inside a word such as don't is not taken as
        ' an opening mark. The lazy body stops at the first closing quote that is followed by a
        ' non-alphanumeric, and it cannot cross a CR or LF.
        Dim pattern = "(?<=^|[^a-zA-Z0-9])'([^'\r\n]+?)'(?=[^a-zA-Z0-9]|$)"
        ' Multiline makes ^ and $ match at the start and end of each line, and "$1" keeps the
        ' quoted text, so He said 'go now'. becomes He said "go now".
        Return RegularExpressions.Regex.Replace(sceneText, pattern, """$1""", RegularExpressions.RegexOptions.Multiline)
    End Function

    Public Function AddQuotes(ByVal BareString As String) As String
        Return DblQuote & BareString & DblQuote
    End Function

    Public Function RemoveQuotes(ByVal StringWithQuotes As String) As String
        ' Removes every double quote anywhere in the string, not only at the ends; StripDblQuotes
        ' handles the ends only.
        Return Replace(StringWithQuotes, DblQuote, "")
    End Function

    Public Function AddSingleQuotes(ByVal BareString As String) As String
        Return "'" & BareString & "'"
    End Function


    Public Function StringsEqual(First As String, Second As String) As Boolean
        Dim Res As Boolean = False

        Try
            ' Both sides are trimmed before an ordinal, case-insensitive comparison, so " Cat" and
            ' "CAT " are equal. A Nothing argument throws on Trim, and the Catch logs it and
            ' returns False.
            First = First.Trim
            Second = Second.Trim

            If First.Equals(Second, StringComparison.OrdinalIgnoreCase) Then
                Res = True
            End If
        Catch ex As Exception
            Res = False
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
        Return Res
    End Function


    ''' <summary>
    ''' Matches Child as a whole word anywhere in Parent, ignoring case: "cat" is found in "The Cat
    ''' sat" but not in "concatenate".
    ''' </summary>
    Public Function ContainsWholeWord(Parent As String, Child As String) As Boolean
        If Child.Trim.Length > 0 Then
            ' Child is escaped, so characters such as "." or "(" match only themselves. A blank Child
            ' gives False.
            Dim RegX As New System.Text.RegularExpressions.Regex("\b" & System.Text.RegularExpressions.Regex.Escape(Child) & "\b", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            Return RegX.Match(Parent).Success
        Else
            Return False
        End If
    End Function


    ''' <summary>
    ''' Does a string contain the characters of another string (ignores case)
    ''' </summary>
    ''' <param name="Parent">The string to be searched</param>
    ''' <param name="Child">The characters being searched for within the parent string</param>
    ''' <returns>Boolean: the parent string contains the searched for text (true) or not (false)</returns>
    Public Function StringContains(ByVal Parent As String, ByVal Child As String) As Boolean
        Dim Res As Boolean = False
        Try
            ' Lower-casing both sides makes the check case-insensitive. A Nothing Parent or Child
            ' throws, which is logged and gives False. An empty Child gives True, as
            ' String.Contains does.
            Res = Parent.ToLower.Contains(Child.ToLower)
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
        Return Res
    End Function


    ''' <summary>
    ''' Finds the location of the child string in the parent string
    ''' </summary>
    ''' <param name="Parent">The string to be searched</param>
    ''' <param name="Child">The characters being searched for within the parent string</param>
    ''' <returns>Integer: The location of the child string in the parent string</returns>
    Public Function MyInstr(Parent As String, Child As String) As Long
        ' as InStr, but ignores case
        Return InStr(1, Parent, Child, CompareMethod.Text)
    End Function

    ''' <summary>
    ''' Runs the same case-insensitive search as MyInstr but can begin at StartPos and returns
    ''' Integer. ReplaceFirst relies on its 1-based result, with 0 for not found.
    ''' </summary>
    Public Function SubstringLocation(Parent As String, Child As String, Optional StartPos As Integer = 1) As Integer
        ' as InStr, but ignores case
        Return InStr(StartPos, Parent, Child, CompareMethod.Text)
    End Function

    Public Function SubstringLocationRev(Parent As String, Child As String, Optional StartPos As Integer = 0) As Integer
        ' A StartPos of 0 or less means searching backwards from the last character, so the last
        ' occurrence in the whole string is found.
        If StartPos <= 0 Then StartPos = Len(Parent)
        ' as InStr, but ignores case
        Return InStrRev(Parent, Child, StartPos, CompareMethod.Text)
    End Function

    Public Function RemoveDoubleCharCaseSensitive(strToCheck As String, CharToFind As String) As String
        ' String.Replace works in one pass, so runs longer than two need the loop: "aaaa" with "a"
        ' becomes "aa" on the first pass and "a" on the second. Matching is case-sensitive.
        Do Until strToCheck.Contains(CharToFind & CharToFind) = False
            strToCheck = strToCheck.Replace(CharToFind & CharToFind, CharToFind)
        Loop
        Return strToCheck
    End Function

    Public Function TrimCommasAndSpaces(TextString As String) As String
        ' Takes a string and strips all commas & spaces from its beginning and end

        Return TextString.Trim(" "c, ","c)
    End Function

    Public Function TrimChars(TextString As String, Chars As String) As String
        ' Takes a string, strips leading and trailing instances of the characters in the Chars string
        Dim TestCharArray(Chars.Length) As Char
        For intIndex As Integer = 0 To Chars.Length - 1
            TestCharArray(intIndex) = Chars.Chars(intIndex)
        Next

        Return TextString.Trim(TestCharArray)
    End Function

    Public Function TrimQuotes(TextString As String) As String
        ' Bound 1 gives exactly two elements, the straight double and single quotes. Any number of
        ' either are trimmed from both ends, so a string wrapped in several layers of mixed
        ' straight quotes loses them all.
        Dim TestCharArray(1) As Char
        TestCharArray(0) = DblQuote
        TestCharArray(1) = "'"c

        Return TextString.Trim(TestCharArray)
    End Function

    Function RemoveSwearing(ByVal TextString As String) As String
        ' A Nothing input returns "", and a blank one is returned as it is.
        If IsNullOrWhiteSpace(TextString) Then Return If(TextString, "")

        Dim Options As RegularExpressions.RegexOptions = RegularExpressions.RegexOptions.IgnoreCase

        ' Each entry is matched as a whole word, ignoring case, so the shorter entries never fire
        ' inside the longer forms; those are caught by their own entries.
        Dim SwearWords() As String = {"fuck", "piss", "shit", "cunt", "fucker", "fucking", "motherfucker"}

        For Each w In SwearWords
            ' Entries ending in "ing" become "beeping" so the replacement keeps the participle
            ' form; all others become "beep".
            If w.EndsWith("ing") Then
                TextString = RegularExpressions.Regex.Replace(TextString, "\b" & RegularExpressions.Regex.Escape(w) & "\b", "beeping", Options)
            Else
                TextString = RegularExpressions.Regex.Replace(TextString, "\b" & RegularExpressions.Regex.Escape(w) & "\b", "beep", Options)
            End If
        Next

        Return TextString
    End Function

    Public Function FirstLetterUpperCase(ByVal TextString As String) As String
        'takes a string like A STRING OF CHARACTERS
        'and returns it as   A string of characters
        Return FirstLetterUpperCase(TextString, True)
    End Function

    Public Function FirstLetterUpperCase(ByVal TextString As String, MakeRestLower As Boolean) As String
        'takes a string like A STRING OF CHARACTERS
        'and returns it as   A string of characters (if MakeRestLower is True)
        'or                  A STRING OF CHARACTERS (if MakeRestLower is False)
        If IsNullOrWhiteSpace(TextString) Then Return If(TextString, "")
        If TextString.Length = 1 Then Return TextString.ToUpper
        ' The tail after the first character is taken separately so it can be lower-cased on its
        ' own before the upper-cased first character is put back in front.
        Dim strRes As String = TextString.Substring(1)
        If MakeRestLower Then
            strRes = strRes.ToLower
        End If
        strRes = TextString.Substring(0, 1).ToUpper & strRes
        Return strRes
    End Function

    ''' <summary>
    ''' Removes one trailing run made only of characters from Chars and leaves the rest; a null or
    ''' empty Content or Chars comes back unchanged. Regex.Escape does not escape "-" or "]", which
    ''' have meaning inside a character class, so they are escaped by hand before the set is
    ''' bracketed. For Content "abc-..-" and Chars ".-", the pattern [\.\-]+$ removes "-..-" and
    ''' gives "abc".
    ''' </summary>
    Public Function EatFromEnd(Content As String, Chars As String) As String
        If String.IsNullOrEmpty(Content) Then Return Content
        If String.IsNullOrEmpty(Chars) Then Return Content

        ' Escape regex-special characters within `Chars`
        Dim EscapedChars = RegularExpressions.Regex.Escape(Chars).Replace("-", "\-").Replace("]", "\]")

        ' Match any characters from the set `Chars` 1+ times at the end of the string
        Dim Pattern = "[" & EscapedChars & "]+$"

        ' Replace the matched characters with an empty string
        Return RegularExpressions.Regex.Replace(Content, Pattern, "")
    End Function

    Public Function EatFromEnd_Old(Content As String, Chars As String) As String
        If Chars.Length > 0 Then
            ' The array has Chars.Length + 1 elements, so its last one stays the null character
            ' and TrimEnd also drops trailing nulls.
            Dim CharArr(Chars.Length) As Char
            For i = 0 To Chars.Length - 1
                CharArr(i) = Chars.Substring(i, 1)
            Next
            Return Content.TrimEnd(CharArr)
        Else
            Return Content
        End If
    End Function

    Public Function EatJunkFromEndF(ByVal Content As String) As String
        ' TrimEnd removes any trailing mix of spaces, LF, CR and hyphens, so "end -" & vbCrLf
        ' becomes "end".
        Dim Junk() As Char = {" ", vbLf, vbCr, "-"}
        Return Content.TrimEnd(Junk)
    End Function

    Public Function EatJunkFromStartF(ByVal Content As String) As String
        Dim Junk() As Char = {" ", vbLf, vbCr, "-"}
        Return Content.TrimStart(Junk)
    End Function

    Public Function EatJunkFromBothEnds(ByVal Content As String) As String
        ' A Nothing or empty Content returns "" here, whereas the one-ended versions call TrimEnd
        ' or TrimStart on Content directly.
        If String.IsNullOrEmpty(Content) Then Return ""

        Dim Junk() As Char = {" ", vbLf, vbCr, "-"}

        Return Content.Trim(Junk)
    End Function

    ''' <summary>
    ''' Gives the same result as StringContains, so case is ignored and a Nothing argument gives
    ''' False.
    ''' </summary>
    Public Function Contains(ByVal StringToSearch As String, ByVal StringToLookFor As String) As Boolean
        If StringContains(StringToSearch, StringToLookFor) Then
            Return True
        End If
        Return False
    End Function

    Public Function TrimNull(ByVal sStringToTrim As String) As String
        Return sStringToTrim.TrimEnd(NullCharArr)
    End Function

    ''' <summary>
    ''' Returns the part before the first null character, so "abc" &amp; vbNullChar &amp; "junk"
    ''' gives "abc". A Nothing or all-whitespace string returns "", and a string with no null comes
    ''' back whole.
    ''' </summary>
    Public Function TrimNullAndAfter(ByVal str As String) As String
        If IsNullOrWhiteSpace(str) Then Return ""
        Try
            If str.Contains(vbNullChar) Then
                If str.IndexOf(vbNullChar, StringComparison.Ordinal) = 0 Then Return ""
                Return str.Substring(0, str.IndexOf(vbNullChar, StringComparison.Ordinal))
            Else
                Return str
            End If
        Catch ex As Exception
            Return str
        End Try
    End Function

    ''' <summary>
    ''' Only trailing null characters are removed, and spaces stay; TrimcTrim removes both.
    ''' </summary>
    Public Function cTrim(ByVal StringToTrim As String) As String
        Return TrimNull(StringToTrim)
    End Function

    Public Function RemoveCRLFFromBothEndsF(ByVal BodyText As String) As String
        ' Removes any mix of CR and LF at both ends through CRLFArr. Spaces are not trimmed, so "
        ' x" & vbCrLf becomes " x".
        Return If(BodyText.Trim(CRLFArr), "")
    End Function


    Public Function RemoveLFFromBothEndsF(ByVal BodyText As String) As String
        Return If(BodyText.Trim(LFArr), "")
    End Function

    Public Function RemoveCRLFFromEndF(ByVal BodyText As String) As String
        ' Also strips trailing spaces interleaved with line breaks, so "text \r\n \r\n" becomes
        ' "text". StripCRLFSpaceFromEnd gives the same result.
        Dim s As String = System.Text.RegularExpressions.Regex.Replace(BodyText, "[\r\n ]+$", "")
        Return If(s, "")
    End Function


    Public Function RemoveCharFromEndF(ByVal BodyText As String, ByVal Character As String) As String
        Return If(BodyText.TrimEnd(Character), "")
    End Function

    ''' <summary>
    ''' Trims any trailing run of the given characters.
    ''' </summary>
    Public Function RemoveCharFromEndF(ByVal BodyText As String, ByVal Characters() As Char) As String
        Return If(BodyText.TrimEnd(Characters), "")
    End Function

    Public Function RemoveCRLFFromStartF(ByVal BodyText As String) As String
        ' TrimStart with CRLFArr drops any mix of leading CR and LF. RemoveAllCRLFFromStartF and
        ' StripCRLFFromStart reach the same result through a regex.
        Return If(BodyText.TrimStart(CRLFArr), "")
    End Function

    Public Function RemoveAllCRLFFromStartF(ByVal BodyText As String) As String
        Dim pattern As String = "^[\r\n]+"
        Return System.Text.RegularExpressions.Regex.Replace(BodyText, pattern, "")
    End Function

    ''' <summary>
    ''' Only carriage returns are removed, so a leading CRLF loses its CR and keeps the LF.
    ''' </summary>
    Public Function RemoveCRFromStartF(ByVal BodyText As String) As String
        Dim pattern As String = "^[\r]+"
        Return System.Text.RegularExpressions.Regex.Replace(BodyText, pattern, "")
    End Function

    Public Function StripToFirstCRLF(ByVal BodyText As String) As String
        Dim lngpos As Integer
        lngpos = Instr(BodyText, vbCrLf, CompareMethod.Text)
        ' InStr gives the 1-based position of the CR; as a 0-based index, lngpos + 1 is the
        ' character after the LF. For "ab" & vbCrLf & "cd", lngpos is 3 and Substring(4) returns
        ' "cd". Without a CRLF the text is returned whole.
        If lngpos > 0 Then BodyText = BodyText.Substring(lngpos + 1)
        Return BodyText
    End Function

    Public Function StripToFirstMatch(ByVal BodyText As String, ByVal StringToFind As String) As String
        Dim lngpos As Integer
        lngpos = Instr(BodyText, StringToFind, CompareMethod.Text)
        ' The search ignores case, and lngpos + Len - 1 is the 0-based index just past the match.
        ' StripToFirstMatch("Name: Bob", ": ") has lngpos 5 and returns Substring(6), which is
        ' "Bob".
        If lngpos > 0 Then BodyText = BodyText.Substring(lngpos + Len(StringToFind) - 1)
        Return BodyText
    End Function

    ''' <summary>
    ''' Keeps what follows the last occurrence of StringToFind, with MatchCase choosing a
    ''' case-sensitive or case-insensitive comparison for both tests. If the text ends with
    ''' StringToFind the result is "", and if StringToFind is absent the text comes back whole.
    ''' </summary>
    Public Function KeepStringAfter(ByVal BodyText As String, ByVal StringToFind As String, ByVal MatchCase As Boolean) As String
        Dim comp As StringComparison
        If MatchCase Then
            comp = StringComparison.Ordinal
        Else
            comp = StringComparison.InvariantCultureIgnoreCase
        End If

        Try
            If BodyText.EndsWith(StringToFind, comp) Then Return ""
            ' A start of -1 makes InStrRev search from the end of the string. For "a/b/c" and "/",
            ' lngpos is 4 and Substring(4) returns "c". Any exception, such as one from a Nothing
            ' argument, is swallowed and BodyText is returned as it stood.
            Dim lngpos As Integer = InStrRev(BodyText, StringToFind, -1, If(MatchCase, CompareMethod.Binary, CompareMethod.Text))
            If lngpos > 0 Then
                BodyText = BodyText.Substring(lngpos + StringToFind.Length - 1)
            End If
        Catch ex As Exception
            'ignore errors
        End Try
        Return BodyText

    End Function

    Public Function RemoveLFFromEndF(ByVal BodyText As String) As String
        ' Only LF is removed, so text ending in CRLF keeps its final CR.
        Return System.Text.RegularExpressions.Regex.Replace(BodyText, "[\n]+$", "")
    End Function


    Public Function RemoveLFFromStartF(ByVal BodyText As String) As String
        Return System.Text.RegularExpressions.Regex.Replace(BodyText, "^[\n]+", "")
    End Function

    Public Function StripCRLFFromStart(ByVal BodyText As String) As String
        Return System.Text.RegularExpressions.Regex.Replace(BodyText, "^[\r\n]+", "")
    End Function
    ''' <summary>
    ''' Removes any trailing run of CR and LF but no spaces, unlike StripCRLFSpaceFromEnd.
    ''' </summary>
    Public Function StripCRLFFromEnd(ByVal BodyText As String) As String
        Return System.Text.RegularExpressions.Regex.Replace(BodyText, "[\r\n]+$", "")
    End Function

    Public Function StripCRLFSpaceFromEnd(ByVal BodyText As String) As String
        Return System.Text.RegularExpressions.Regex.Replace(BodyText, "[\r\n ]+$", "")
    End Function

    Public Function SentenceCase(ByVal TextString As String) As String
        Try
            Dim objInfo As Globalization.TextInfo = System.Globalization.CultureInfo.CurrentCulture.TextInfo
            If IsNullOrWhiteSpace(TextString) Then Return TextString
            If TextString.Length = 1 Then Return TextString.ToUpper
            ' TextInfo.ToTitleCase capitalises the first letter of every word under the current
            ' culture, not just the first word. It leaves words written wholly in capitals as they
            ' are, so "the BBC news" becomes "The BBC News". Any exception returns the input
            ' unchanged.
            Return objInfo.ToTitleCase(TextString)
        Catch ex As Exception
            Return TextString
        End Try
    End Function

    ''' <summary>
    ''' Runs the same search as MyInstr and SubstringLocation, returning a 1-based position or 0.
    ''' </summary>
    Public Function TextInstr(ByVal MainString As String, ByVal LookFor As String) As Integer
        ' returns location of string LookFor in string MainString
        ' search is NOT case-sensitive
        Return InStr(1, MainString, LookFor, CompareMethod.Text)
    End Function

    ''' <summary>
    ''' Collects the allowed characters one regex match at a time instead of deleting the others.
    ''' The result is trimmed, and any exception returns the input as it was.
    ''' </summary>
    Public Function RemoveNonAlphaNumericF_old(ByVal StringToClean As String, ByVal AlsoRetain As String) As String
        Try
            Dim sb As New System.Text.StringBuilder
            Dim patt As String = " A-Za-z0-9"

            If AlsoRetain.Length > 0 Then
                patt = patt & System.Text.RegularExpressions.Regex.Escape(AlsoRetain)
            End If

            Dim RegX As New System.Text.RegularExpressions.Regex("[" & patt & "]")
            Dim matches As System.Text.RegularExpressions.MatchCollection = RegX.Matches(StringToClean)
            ' Iterate through each match found
            For Each m As System.Text.RegularExpressions.Match In matches
                sb.Append(m.Value)
            Next
            Return sb.ToString.Trim
        Catch ex As Exception
            Return StringToClean
        End Try
    End Function

    ''' <summary>
    ''' Removes all non-alphanumeric characters from StringToClean except the characters defined in AlsoRetain
    ''' </summary>
    ''' <param name="StringToClean"></param>
    ''' <param name="AlsoRetain"></param>
    ''' <param name="RetainUnicode">Retain any Unicode letters or numbers</param>
    ''' <returns></returns>
    Public Function RemoveNonAlphaNumericF(ByVal StringToClean As String, ByVal AlsoRetain As String, Optional ByVal RetainUnicode As Boolean = False) As String
        Try
            If String.IsNullOrEmpty(StringToClean) Then Return ""
            ' RetainUnicode switches the kept set from ASCII letters and digits to any Unicode
            ' letter or number. The space is kept in both cases, and the result is trimmed
            ' afterwards.
            Dim patt As String = If(RetainUnicode, "\p{L}\p{N} ", "A-Za-z0-9 ")
            If Not String.IsNullOrEmpty(AlsoRetain) Then
                ' Regex.Escape leaves "-" and "]" alone, so they are escaped by hand to keep them
                ' literal inside the negated class.
                patt = patt & RegularExpressions.Regex.Escape(AlsoRetain).Replace("-", "\-").Replace("]", "\]")
            End If
            Dim pattern As String = "[^" & patt & "]"
            ' For "Hello, wörld_1!" with AlsoRetain "_", the result is "Hello wrld_1", or "Hello
            ' wörld_1" when RetainUnicode is True.
            Return RegularExpressions.Regex.Replace(StringToClean, pattern, "").Trim
        Catch ex As Exception
            Return StringToClean
        End Try
    End Function

    ''' <summary>
    ''' Passes "_" as AlsoRetain to the string overload when RetainUnderScore is True, and ""
    ''' otherwise.
    ''' </summary>
    Public Function RemoveNonAlphaNumericF(ByVal StringToClean As String, ByVal RetainUnderScore As Boolean, Optional ByVal RetainUnicode As Boolean = False) As String
        Dim AlsoRetain As String = ""
        If RetainUnderScore Then AlsoRetain = "_"

        Return RemoveNonAlphaNumericF(StringToClean, AlsoRetain, RetainUnicode)
    End Function

    ''' <summary>
    ''' Checks one character at a time, keeping ASCII letters, digits and spaces, plus underscores
    ''' when asked. It then strips trailing nulls and trims.
    ''' </summary>
    Public Function RemoveNonAlphaNumericF_old(ByVal StringToClean As String, ByVal RetainUnderScore As Boolean) As String
        If Len(StringToClean) = 0 Then Return ""
        Try
            Dim strChar As String
            Dim sbRes As New System.Text.StringBuilder

            For i = 0 To Len(StringToClean) - 1
                strChar = StringToClean.Chars(i)
                Select Case strChar
                    Case "A" To "Z", "a" To "z", "0" To "9", " "
                        sbRes.Append(strChar)
                    Case "_"
                        If RetainUnderScore Then sbRes.Append(strChar)
                    Case Else
                        'ignore
                End Select
            Next

            Return TrimNull(sbRes.ToString).Trim
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return StringToClean
        End Try
    End Function

    ''' <summary>
    ''' Strips only the leading run of characters that are neither letters, digits nor spaces, then
    ''' trims. "--!Hello" becomes "Hello", but for " -x" the leading space ends the run at once, and
    ''' the later Trim leaves "-x".
    ''' </summary>
    Public Function RemoveNonAlphaFromStart(ByVal StringToClean As String, Optional ByVal RetainUnicode As Boolean = False) As String
        If String.IsNullOrEmpty(StringToClean) Then Return ""
        Try
            Dim patt As String = ""
            If RetainUnicode Then
                patt = "^[^\p{L}\p{N} ]+"
            Else
                patt = "^[^A-Za-z0-9 ]+"
            End If

            Dim result As String = RegularExpressions.Regex.Replace(StringToClean, patt, "")
            Return TrimNull(result).Trim
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return StringToClean
        End Try
    End Function


    Public Function RemoveNonAlphaFromStart_Old(ByVal StringToClean As String) As String
        If Len(StringToClean) = 0 Then Return ""
        Try
            Dim sbRes As New System.Text.StringBuilder
            Dim strChar As String
            ' bStarted turns True at the first letter, digit or space; after that, every character
            ' is kept whatever it is.
            Dim bStarted As Boolean = False
            For i = 0 To Len(StringToClean) - 1
                strChar = StringToClean.Chars(i)
                Select Case strChar
                    Case "A" To "Z", "a" To "z", "0" To "9", " "
                        bStarted = True
                        sbRes.Append(strChar)
                    Case Else
                        If bStarted Then
                            sbRes.Append(strChar)
                        End If
                End Select
            Next
            Return TrimNull(sbRes.ToString).Trim
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return StringToClean
        End Try
    End Function


    Public Function RemoveAllSpaces(ByVal StringToAlter As String) As String
        Return RemoveAll(StringToAlter, " ")
    End Function

    ''' <summary>
    ''' Removes a string entirely from within another string
    ''' </summary>
    ''' <param name="StringToAlter">The original string</param>
    ''' <param name="ToRemove">The string to be removed from the original string</param>
    ''' <returns>String (original string with substring removed)</returns>
    Public Function RemoveAll(ByVal StringToAlter As String, ByVal ToRemove As String) As String
        Dim strRes As String
        Try
            strRes = Replace(StringToAlter, ToRemove, "")
        Catch ex As Exception
            Return StringToAlter
        End Try
        Return strRes
    End Function

    Public Function RemoveAll(ByVal StringToAlter As String, ByVal ToRemove() As String) As String
        Dim strRes As String
        Try
            ' Each entry is removed in array order with a single pass, so a removal can create a
            ' new copy that stays: removing "ab" from "aabb" leaves "ab". KeepReplacing repeats
            ' until none is left.
            For Each ch In ToRemove
                StringToAlter = RemoveAll(StringToAlter, ch)
            Next
            strRes = StringToAlter
        Catch ex As Exception
            Return StringToAlter
        End Try
        Return strRes
    End Function


    Public Function RemoveDblSpaces(ByVal StringToAlter As String) As String
        Try
            ' " +" collapses each run of spaces to one; tabs and other whitespace are left alone.
            Return System.Text.RegularExpressions.Regex.Replace(StringToAlter, " +", " ")
        Catch ex As Exception
            Return StringToAlter
        End Try
    End Function

    Public Function RemoveDoubleLineFeeds(ByVal StringToAlter As String) As String
        ' CRLF pairs are collapsed before bare LF pairs, so runs of blank lines in either style
        ' shrink to single breaks.
        StringToAlter = KeepReplacing(StringToAlter, vbCrLf & vbCrLf, vbCrLf)
        StringToAlter = KeepReplacing(StringToAlter, vbLf & vbLf, vbLf)
        Return StringToAlter
    End Function

    Public Function RemoveDblCRLF(ByVal StringToAlter As String) As String
        Return KeepReplacing(StringToAlter, vbCrLf & vbCrLf, vbCrLf)
    End Function

    Public Function RemoveDblLF(ByVal StringToAlter As String) As String
        Return KeepReplacing(StringToAlter, vbLf & vbLf, vbLf)
    End Function

    ''' <summary>
    ''' Repeats Replace until Find no longer occurs, so "a\n\n\n\nb" with "\n\n" to "\n" takes two
    ''' passes to become "a\nb". Replacewith must not contain Find, or the loop never ends. A
    ''' Nothing input gives "" and a blank one is returned unchanged. An empty Find makes
    ''' String.Replace throw, and the Catch returns the input.
    ''' </summary>
    Public Function KeepReplacing(ByVal StringToAlter As String, ByVal Find As String, ByVal Replacewith As String) As String
        If IsNullOrWhiteSpace(StringToAlter) Then Return If(StringToAlter, "")
        Try
            Dim strRes As String = StringToAlter
            Do While strRes.Contains(Find)
                strRes = strRes.Replace(Find, Replacewith)
            Loop
            Return strRes
        Catch ex As Exception
            Return StringToAlter
        End Try
    End Function

    Public Function CRLFToSpaces(ByVal StringToAlter As String) As String
        'Converts CRLFs within a string to spaces.
        Try
            If StringToAlter Is Nothing Then Return ""
            ' \r\n is tried before \r and \n, so a CRLF pair becomes one space rather than two:
            ' "a\r\nb" gives "a b".
            Return System.Text.RegularExpressions.Regex.Replace(StringToAlter, "\r\n|\r|\n", " ")
        Catch
            Return StringToAlter
        End Try
    End Function

    Public Function CRLFToSpacesOld(ByVal StringToAlter As String) As String
        Dim strRes As String
        Try
            ' Replacing vbCrLf first gives one space per CRLF pair, as in CRLFToSpaces.
            strRes = StringToAlter.Replace(vbCrLf, " ")
            strRes = strRes.Replace(vbLf, " ")
            strRes = strRes.Replace(vbCr, " ")
            Return strRes
        Catch ex As Exception
            Return StringToAlter
        End Try
    End Function

    Public Function StripDblQuotes(ByVal StringToStrip As String) As String
        If IsNullOrWhiteSpace(StringToStrip) Then Return ""
        ' Removes at most one opening quote at the start and one closing quote at the end, either
        ' straight or one of the listed curly forms. A quoted "hi" becomes hi, and inner quotes
        ' stay.
        Return System.Text.RegularExpressions.Regex.Replace(StringToStrip, "^[\u0093\u201C""]|[\u0094\u201D""]$", "")
    End Function

    Public Function StripDblQuotesOld(ByVal StringToStrip As String) As String
        If IsNullOrWhiteSpace(StringToStrip) Then Return ""
        Dim FancyQ1 As String = ascii_FancyLeftQuoteDbl & unicode_FancyLeftQuoteDbl & DblQuote
        Dim FancyQ2 As String = ascii_FancyRightQuoteDbl & unicode_FancyRightQuoteDbl & DblQuote
        Dim c As Char
        Try
            c = StringToStrip.Substring(0, 1)
            ' The first character is checked against the opening-quote set and the last against
            ' the closing-quote set, and each is removed on a match. The emptiness check between
            ' the two steps keeps Substring from failing when the input was a lone quote.
            If FancyQ1.Contains(c) Then
                StringToStrip = StringToStrip.Substring(1)
            End If
            If String.IsNullOrEmpty(StringToStrip) Then Return ""
            c = StringToStrip.Substring(StringToStrip.Length - 1, 1)
            If FancyQ2.Contains(c) Then
                StringToStrip = StringToStrip.Substring(0, StringToStrip.Length - 1)
            End If
            Return StringToStrip
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return StringToStrip
        End Try
    End Function


    Public Function StripSingleQuotes(ByVal StringToStrip As String) As String
        If IsNullOrWhiteSpace(StringToStrip) Then Return ""
        ' Works like StripDblQuotes for single quotes, removing one leading and one trailing
        ' straight or curly single quote.
        Return System.Text.RegularExpressions.Regex.Replace(StringToStrip, "^[\u0091\u2018']|[\u0092\u2019']$", "")
    End Function

    Public Function StripSingleQuotesOld(ByVal StringToStrip As String) As String
        If IsNullOrWhiteSpace(StringToStrip) Then Return ""
        Dim FancyQ1 As String = ascii_FancyLeftQuote & unicode_FancyLeftQuote & "'"
        Dim FancyQ2 As String = ascii_FancyRightQuote & unicode_FancyRightQuote & "'"
        Dim c As Char
        Try
            c = StringToStrip.Substring(0, 1)
            ' Follows the same two-step check as StripDblQuotesOld, using the single-quote
            ' constants.
            If FancyQ1.Contains(c) Then
                StringToStrip = StringToStrip.Substring(1)
            End If
            If String.IsNullOrEmpty(StringToStrip) Then Return ""
            c = StringToStrip.Substring(StringToStrip.Length - 1, 1)
            If FancyQ2.Contains(c) Then
                StringToStrip = StringToStrip.Substring(0, StringToStrip.Length - 1)
            End If
            Return StringToStrip
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return StringToStrip
        End Try
    End Function

    Public Function ConvertFancyQuotes(ByVal strText As String) As String
        Dim result As String = strText
        Dim pattern As String = "[\u0091\u0092\u2018\u2019\u0093\u0094\u201C\u201D]"
        Return RegularExpressions.Regex.Replace(result, pattern, Function(m)
                                                                     ' The evaluator maps each listed curly single quote
                                                                     ' to a straight single quote and each curly double
                                                                     ' quote to a straight double quote; all other text
                                                                     ' is untouched.
                                                                     Select Case AscW(m.Value)
                                                                         Case &H91, &H92, &H2018, &H2019
                                                                             Return "'"
                                                                         Case &H93, &H94, &H201C, &H201D
                                                                             Return """"
                                                                         Case Else
                                                                             Return m.Value
                                                                     End Select
                                                                 End Function)
    End Function

    Public Function ConvertFancyQuotesOld(ByVal strText As String) As String
        Dim sb As New System.Text.StringBuilder
        Dim FancyQuotes As String = ascii_FancyLeftQuote & ascii_FancyRightQuote & ascii_FancyLeftQuoteDbl & ascii_FancyRightQuoteDbl & unicode_FancyLeftQuote & unicode_FancyRightQuote & unicode_FancyLeftQuoteDbl & unicode_FancyRightQuoteDbl
        ' StraightQuotes is matched by position to FancyQuotes: two singles, two doubles, then the
        ' same again. The index of a curly quote in FancyQuotes therefore picks its straight
        ' replacement, and reordering either string breaks the pairing.
        Dim StraightQuotes As String = "''" & ascii_DblQuote & ascii_DblQuote & "''" & ascii_DblQuote & ascii_DblQuote
        Dim index As Integer
        Dim myChar As Char
        Try
            For Each c In strText
                index = FancyQuotes.IndexOf(c)
                If index >= 0 Then
                    myChar = StraightQuotes.Substring(index, 1)
                    sb.Append(myChar)
                Else
                    sb.Append(c)
                End If
            Next
            Return sb.ToString
        Catch ex As Exception
            Return strText
        End Try
    End Function

    Public Function RemoveAllPunctuation(ByVal StringToClean As String, ByVal Preserve As String) As String
        ' \p{P} and \p{S} cover Unicode punctuation and symbols, so "$", "+" and "©" go as well as
        ' ".". A matched character is kept only when it appears in Preserve, so
        ' RemoveAllPunctuation("Don't stop!", "'") gives "Don't stop". A Nothing input gives "".
        Return RegularExpressions.Regex.Replace(If(StringToClean, ""), "[\p{P}\p{S}]", Function(m) If(Preserve?.Contains(m.Value), m.Value, ""))
    End Function


    Public Function RemoveAllPunctuation(ByVal StringToClean As String) As String
        Return RemoveAllPunctuation(StringToClean, "")
    End Function
    Public Function RemoveAllPunctuationOld(ByVal StringToClean As String, ByVal Preserve As String) As String
        Dim sbRes As New System.Text.StringBuilder

        Try
            For Each c In StringToClean
                ' Preserve is checked first, so a preserved character is kept even when it counts
                ' as punctuation or a symbol.
                If Preserve.Contains(c) Then
                    sbRes.Append(c)
                ElseIf Char.IsPunctuation(c) OrElse Char.IsSymbol(c) Then
                    'do nothing
                Else
                    sbRes.Append(c)
                End If
            Next
            Return sbRes.ToString
        Catch ex As Exception
            Return StringToClean
        End Try
    End Function

    Public Function RemoveAllPunctuationOld(ByVal StringToClean As String) As String
        Dim sbRes As New System.Text.StringBuilder
        Try
            For Each c In StringToClean
                If Char.IsPunctuation(c) OrElse Char.IsSymbol(c) Then
                    'do nothing
                Else
                    sbRes.Append(c)
                End If
            Next
            Return sbRes.ToString
        Catch ex As Exception
            Return StringToClean
        End Try
    End Function

    ''' <summary>
    ''' Cleans a string only by converting carriage returns and line feeds to spaces.
    ''' </summary>
    ''' <param name="StringToClean"></param>
    ''' <returns></returns>
    Public Function CleanCRLFF(ByVal StringToClean As String) As String
        Return CRLFToSpaces(StringToClean)
    End Function

    Public Function StripCRLF(ByVal StringToClean As String) As String
        ' Deletes every CR and LF without putting a space in their place, so "a\r\nb" becomes
        ' "ab", where CRLFToSpaces gives "a b".
        Return RegularExpressions.Regex.Replace(If(StringToClean, ""), "[\r\n]", "")
    End Function

    Public Function StripCRLFOld(ByVal StringToClean As String) As String
        Dim sbRes As New System.Text.StringBuilder
        Dim DontWant As String = vbCr & vbLf

        Try
            For Each c In StringToClean
                If Not DontWant.Contains(c) Then
                    sbRes.Append(c)
                End If
            Next
            Return sbRes.ToString
        Catch ex As Exception
            Return StringToClean
        End Try
    End Function


    Public Function CountStringInString(ByVal BigString As String, ByVal ToFind As String, Optional CompareMethod As CompareMethod = CompareMethod.Text) As Integer
        Try
            ' Regex.Matches finds non-overlapping copies, so "aa" occurs twice in "aaaa", and
            ' CompareMethod.Text maps to IgnoreCase. Any exception, for instance from a Nothing
            ' argument, is logged and gives 0.
            Return System.Text.RegularExpressions.Regex.Matches(BigString, System.Text.RegularExpressions.Regex.Escape(ToFind), If(CompareMethod = CompareMethod.Text, System.Text.RegularExpressions.RegexOptions.IgnoreCase, System.Text.RegularExpressions.RegexOptions.None)).Count
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Counts the number of times the ToFind string occurs within the BigString
    ''' e.g. CountStringInString("Once upon a time","a") would return 1
    ''' </summary>
    ''' <param name="BigString">The string containing the smaller string</param>
    ''' <param name="ToFind">The string being searched for in the bigger string</param>
    ''' <param name="CompareMethod">Optional. Whether or not to match case</param>
    ''' <returns>Integer: the number of times ToFind string occurs within BigString</returns>
    Public Function CountStringInStringOld(ByVal BigString As String, ByVal ToFind As String, Optional CompareMethod As CompareMethod = CompareMethod.Text) As Integer
        Dim NumResult As Integer
        Dim lngLoc As Integer
        Try
            lngLoc = Instr(BigString, ToFind, CompareMethod)
            NumResult = 0
            If lngLoc > 0 Then
                Do
                    NumResult = NumResult + 1
                    ' Restarting one character after each hit counts overlapping copies, so "aaaa"
                    ' and "aa" give 3 here, not the 2 that CountStringInString returns.
                    lngLoc = Instr(lngLoc + 1, BigString, ToFind, CompareMethod)
                Loop Until lngLoc = 0
            End If
            Return NumResult
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return 0
        End Try
    End Function


    Public Function Wordcount(ByVal StringToCheck As String) As Integer
        Return Wordcount(StringToCheck, False, False)
    End Function

    Public Function WordcountOld(ByVal StringToCheck As String) As Integer
        Return WordcountOld(StringToCheck, False, False)
    End Function

    ''' <summary>
    ''' Normalises the text in steps and then counts the pieces between single spaces. With
    ''' HyphenatedEqualsOneWord False, "well-known fact" becomes "well known fact" and counts 3;
    ''' with True it counts 2.
    ''' </summary>
    Public Function Wordcount(ByVal StringToCheck As String, ByVal ExcludeComments As Boolean, HyphenatedEqualsOneWord As Boolean) As Integer
        Try
            ' Ensure null or empty input isn't an issue.
            Dim Result As String = If(StringToCheck, "")

            ' Exclude /* */ comments if requested.
            If ExcludeComments Then
                Result = RegularExpressions.Regex.Replace(
                    Result,
                    "/\*.*?\*/",
                    Function(Match) RegularExpressions.Regex.Replace(Match.Value, "[^\r\n]", " "),
                    RegularExpressions.RegexOptions.Singleline
                )
                ' Without Multiline, $ matches only at the end of the string or before a final
                ' newline, so trailing spaces and tabs are trimmed there and not on every line.
                Result = RegularExpressions.Regex.Replace(Result, "[ \t]+$", "")
            End If

            ' Simplify some characters: lf, cr, hyphen, endash, emdash become spaces (only includes hyphen if its presence signifies a 1-word hyphenated compound);
            ' strings of multiple consecutive spaces conflate to one space, and the result is trimmed.
            ' The dashes are the Unicode ones and their code page 1252 bytes read one for one.
            Result = RegularExpressions.Regex.Replace(Result, "[ \r\n\u2013\u2014\u0096\u0097" & If(HyphenatedEqualsOneWord, "", "\-") & "]", " ")
            ' After space runs are collapsed and the ends trimmed, pieces are separated by exactly
            ' one space, so the number of Split pieces is the count.
            Result = RegularExpressions.Regex.Replace(Result, " +", " ").Trim()

            ' Short-circuit: "" -> 0 words.
            If Result.Length = 0 Then Return 0

            ' Split at the spaces divides the string into words.
            Return Result.Split(" "c).Length
        Catch
            Return 0
        End Try
    End Function

    Public Function WordcountOld(ByVal StringToCheck As String, ByVal ExcludeComments As Boolean, HyphenatedEqualsOneWord As Boolean) As Integer
        Try
            ' TrimEnd with an empty array trims trailing whitespace.
            If ExcludeComments Then
                'Remove bits between C-style comment marks
                StringToCheck = StripBetweenTagsF_Old(StringToCheck, "/*", "*/").TrimEnd({})
            End If
            WordcountOld = 0
            If StringToCheck.Length = 0 Then Exit Function
            Dim lngWords As Integer
            Dim Hyphen As Char = "-"c
            Dim endash As Char = Chr(150)
            Dim emdash As Char = Chr(151)
            Dim StopChars As String = vbCr & vbLf & endash & emdash
            If HyphenatedEqualsOneWord = False Then StopChars = StopChars & Hyphen
            Dim CharArr() As Char = StringToCheck.ToCharArray
            Dim NewC As Char
            Dim LastC As Char = " "c
            lngWords = 0
            ' Counts transitions from a non-space character into a space or a stop character. A
            ' stop character is turned into a space, so a run of separators counts once.
            For Each c As Char In CharArr
                NewC = c
                If NewC = " " Then
                    If LastC <> " " Then lngWords = lngWords + 1
                ElseIf StopChars.Contains(NewC) Then
                    NewC = " "c
                    If LastC <> " " Then lngWords = lngWords + 1
                End If
                LastC = NewC
            Next
            ' The last word has no separator after it, hence the + 1: for "a b", one transition
            ' gives 2. A non-empty string with no transitions counts 1, even if it holds only
            ' spaces.
            If lngWords = 0 Then
                lngWords = 1
            Else
                lngWords = lngWords + 1
            End If
            WordcountOld = lngWords
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
            WordcountOld = 0
        End Try
    End Function


    ''' <summary>
    ''' Returns the text before the first space, the whole string when there is none, and "" when it
    ''' starts with a space.
    ''' </summary>
    Public Function UpToFirstSpace(Sentence As String) As String
        Dim i As Integer
        i = Sentence.IndexOf(" ")
        If i < 0 Then Return Sentence
        If i = 0 Then Return ""
        Return Sentence.Substring(0, i)
    End Function

    Public Function StripBetweenTagsF(ByVal StringToAlter As String, ByVal StartTag As String, ByVal EndTag As String) As String
        If StringToAlter Is Nothing Then Return ""
        If StartTag = "" OrElse EndTag = "" Then Return StringToAlter
        ' Both tags are escaped and joined by a lazy .*?, so each start tag pairs with the nearest
        ' end tag after it: "a<!--x-->b<!--y-->c" with "<!--" and "-->" gives "abc". Tags do not
        ' nest, so "[a[b]c]" with "[" and "]" leaves "c]". An unclosed start tag stays, and tags
        ' match in any case.
        Dim pattern As String = RegularExpressions.Regex.Escape(StartTag) & ".*?" & RegularExpressions.Regex.Escape(EndTag)
        Return RegularExpressions.Regex.Replace(StringToAlter, pattern, "", RegularExpressions.RegexOptions.IgnoreCase Or RegularExpressions.RegexOptions.Singleline)
    End Function


    Public Function StripBetweenTagsF_Old(ByVal StringToAlter As String, ByVal StartTag As String, ByVal EndTag As String) As String
        Dim EndTagStart As Integer
        Dim ChunkToStrip As String
        Dim lenStartTag As Integer
        Dim lenEndTag As Integer
        Dim intStartPos As Integer
        Try
            If StringToAlter Is Nothing Then Return ""
            If StartTag = "" Or EndTag = "" Then Return StringToAlter
            If StringToAlter.Trim.Length = 0 Then Return ""
            lenStartTag = Len(StartTag)
            lenEndTag = Len(EndTag)

            Do
                intStartPos = Instr(1, StringToAlter, StartTag, CompareMethod.Text)
                If intStartPos > 0 Then
                    ' Finds the first start tag, ignoring case, then the first end tag found at
                    ' least one character after it, and removes that whole span.
                    EndTagStart = Instr(intStartPos + 1, StringToAlter, EndTag, CompareMethod.Text)
                    If EndTagStart > 0 Then
                        ChunkToStrip = Mid(StringToAlter, intStartPos, EndTagStart + lenEndTag - intStartPos)
                        ' Replace deletes every identical copy of the chunk in one call, not just
                        ' the first. The loop then searches again and stops once a start tag or
                        ' its end tag is missing.
                        StringToAlter = Replace(StringToAlter, (ChunkToStrip), "")
                    End If
                End If
            Loop Until intStartPos = 0 Or EndTagStart = 0

            Return StringToAlter
        Catch ex As Exception
            Return StringToAlter
        End Try
    End Function

    ''' <summary>
    ''' TrimNull runs first because String.Trim does not treat the null character as whitespace, so
    ''' trailing nulls would stop it from reaching the spaces before them.
    ''' </summary>
    Public Function TrimcTrim(ByVal StringToTrim As String) As String
        ' does exactly what the .NET Trim function does
        ' but clears up any fudge caused by null characters
        Dim strTmp As String = TrimNull(StringToTrim)
        Return strTmp.Trim
    End Function

    Public Function TextStringToArray(ByVal strText As String) As String()
        ' Takes a string of text which should contain line break characters at newlines
        '  and converts it to an array using CR or LF as the delimiter
        Dim Delimiter As String = vbCr

        ' Picks one line-break style. CRLF pairs are turned into CR and the text is split on CR;
        ' otherwise LF is used if present, else CR. Text with both CRLF and bare LF keeps the bare
        ' LFs inside its lines, and text with no delimiter gives a one-element array.
        If Instr(strText, vbCrLf, CompareMethod.Text) > 0 Then
            strText = Replace(strText, vbCrLf, vbCr)
        ElseIf Instr(strText, vbLf, CompareMethod.Text) > 0 Then
            Delimiter = vbLf
        End If

        If strText.Contains(Delimiter) Then
            Return Split(strText, Delimiter)
        Else
            Return {strText}
        End If
    End Function

    Public Function TextStringToArray(ByVal strText As String, ByVal Delimiter As String, ByVal CaseSensitive As Boolean) As String()
        ' Takes a string of text which should contain the specified delimiter at newlines
        '  and converts it to an array using that delimiter
        Return Split(strText, Delimiter, CaseSensitive)
    End Function

    ''' <summary>
    ''' Converts one style per call: CRLF pairs when any exist, otherwise bare LFs. A mix of CRLF
    ''' and bare LF therefore keeps the bare LFs.
    ''' </summary>
    Public Function CRLF2CR(ByVal strText As String) As String
        If Instr(strText, vbCrLf, CompareMethod.Text) > 0 Then
            strText = Replace(strText, vbCrLf, vbCr)
        ElseIf Instr(strText, vbLf, CompareMethod.Text) > 0 Then
            strText = Replace(strText, vbLf, vbCr)
        End If
        Return strText
    End Function

    ''' <summary>
    ''' Works like CRLF2CR but produces LF: CRLF pairs become LF if any exist, otherwise bare CRs
    ''' do.
    ''' </summary>
    Public Function CRLF2LF(ByVal strText As String) As String
        If Instr(strText, vbCrLf, CompareMethod.Text) > 0 Then
            strText = Replace(strText, vbCrLf, vbLf)
        ElseIf Instr(strText, vbCr, CompareMethod.Text) > 0 Then
            strText = Replace(strText, vbCr, vbLf)
        End If
        Return strText
    End Function

    Public Function ReplaceAlternatingMarkers(ByVal txtString As String, ByVal Marker As String, ByVal OpenReplace As String, ByVal CloseReplace As String) As String
        ' replaces occurrences of marker alternately with OpenReplace and CloseReplace
        ' so if instances of a marker A were replaced with X and Y,
        ' original string ... A ... A ... A ... A ... would become ... X ... Y ... X ... Y ...
        Dim Loc As Integer
        Dim LastLoc As Integer
        If Instr(txtString, Marker, CompareMethod.Text) = 0 Then
            'no instances of marker, so return string unchanged
            Return txtString
        End If
        Try
            Dim sb As New System.Text.StringBuilder
            Dim LastTag As Integer = 0
            Dim IsOpen As Boolean = False
            Try
                Do
                    LastLoc = Loc
                    ' LastTag is the 0-based index just past the previous marker, which equals the
                    ' marker's 1-based end position, so starting InStr at LastTag + 1 resumes
                    ' right after it. Matching ignores case.
                    Loc = Instr(LastTag + 1, txtString, Marker, CompareMethod.Text)
                    If LastLoc = 0 Then
                        LastLoc = Loc
                    End If
                    ' if there's a match, save the intervening text and replace the marker
                    If Loc > 0 Then
                        ' Loc - LastTag - 1 is the length of the text between markers. For "a*b*c"
                        ' with "*", "<" and ">", the passes append "a<" and then "b>", and the
                        ' tail adds "c" to give "a<b>c". With an odd number of markers, the last
                        ' one becomes OpenReplace.
                        sb.Append(txtString.Substring(LastTag, Loc - LastTag - 1))
                        LastTag = Loc + Marker.Length - 1
                        If IsOpen Then
                            sb.Append(CloseReplace)
                            IsOpen = False
                        Else
                            sb.Append(OpenReplace)
                            IsOpen = True
                        End If
                    End If
                Loop Until Loc = 0
                ' there are no more matches, so save the rest of the string
                If LastLoc > 0 Then
                    ' LastLoc holds the last marker found, because Loc is already 0 when the loop
                    ' ends; LastTag already points just past that whole marker.
                    sb.Append(txtString.Substring(LastTag))
                End If
            Catch ex As Exception
                ' An error inside the loop is logged, and the text built so far is returned.
                cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
            End Try
            Return sb.ToString
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Splits Markup at every OpenBlock and, in each block, replaces only in the text before the
    ''' first CloseBlock, then writes the result back through the ByRef Markup. It returns False and
    ''' leaves Markup unchanged when no OpenBlock occurs; an error is logged and rethrown.
    ''' </summary>
    Public Function ReplaceWithinBlocks(ByRef Markup As String, OpenBlock As String, CloseBlock As String, ByVal Lookfor As String, ByVal ReplaceWith As String) As Boolean
        ' replaces a string within matching text tags
        ' for example, could replace a text string within [IA]...[IZ] tags

        Dim Res As Boolean = True

        Try
            Dim aMarkUp() As String = Split(Markup, OpenBlock, False)
            Dim s As New System.Text.StringBuilder
            If aMarkup.Length > 1 Then
                Dim IsFirst As Boolean = True
                For Each m In aMarkup
                    If IsFirst Then
                        ' The first piece comes before any OpenBlock, so it is kept as it is.
                        IsFirst = False
                    ElseIf m.Contains(CloseBlock) Then
                        Dim pos As Integer
                        Dim CurrentString As String
                        ' For example, with "[IA]" and "[IZ]", "x[IA]cat[IZ]y" splits into "x" and
                        ' "cat[IZ]y". Here pos is 4, "cat" is replaced, and Mid keeps "[IZ]y", so
                        ' with ReplaceWith "dog" the block is rebuilt as "[IA]dog[IZ]y".
                        pos = Instr(m, CloseBlock, CompareMethod.Text)
                        CurrentString = Left(m, pos - 1)
                        m = Mid(m, pos)
                        CurrentString = Replace(CurrentString, Lookfor, ReplaceWith)
                        m = OpenBlock & CurrentString & m
                    Else
                        ' A block that is never closed is kept, OpenBlock included, as it is.
                        m = OpenBlock & m
                    End If
                    s.Append(m)
                Next
                Markup = s.ToString
            Else
                'no text blocks exist
                Res = False
            End If
        Catch ex As Exception
            Res = False
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Throw ex
        End Try
        Return Res
    End Function

    ''' <summary>
    ''' Returns the smallest 1-based position of any character of strChars in StringToSearch, or -1
    ''' when none occurs or strChars is empty. FindFirst("hello world", "wo") gives 5, from the "o".
    ''' The intFirst &lt;= 0 test lets the first hit replace the starting value of -1.
    ''' </summary>
    Public Function FindFirst(ByVal StringToSearch As String, ByVal strChars As String) As Integer
        Dim thisChar As Char
        Dim thisInstr As Integer
        Dim intFirst As Integer

        intFirst = -1

        For intIndex As Integer = 0 To strChars.Length - 1
            thisChar = strChars(intIndex)
            thisInstr = Instr(StringToSearch, thisChar, CompareMethod.Text)
            If thisInstr > 0 Then
                If intFirst <= 0 Then
                    intFirst = thisInstr
                Else
                    If thisInstr < intFirst Then intFirst = thisInstr
                End If
            End If
        Next
        Return intFirst
    End Function

    Public Function CalculateMD5Hash(ByVal strInput As String) As String
        Dim objMD5 As Security.Cryptography.MD5
        objMD5 = Security.Cryptography.MD5.Create()
        ' Encoding.ASCII turns each non-ASCII character into "?" before hashing. The digest is
        ' written as 32 uppercase hex characters, two per byte.
        Dim InputHash As Byte() = System.Text.Encoding.ASCII.GetBytes(strInput)
        Dim MD5Hashed As Byte() = objMD5.ComputeHash(InputHash)
        Dim sb As New System.Text.StringBuilder()
        For Each byt In MD5Hashed
            sb.Append(byt.ToString("X2"))
        Next
        Return sb.ToString
    End Function

    Public Function FindEvery(ByVal strToSearch As String, ByVal strToFind As String) As Integer()
        ' Function returns an array containing the indices of all occurences of one string within another
        ' e.g. FindEvery("This is me","is") returns (3,6,0)
        Dim intFound() As Integer
        Dim CharsToDelete As Integer
        Dim intPos As Integer
        Dim intIndex As Integer

        If strToFind.Length = 0 Or strToSearch.Length = 0 Then
            Throw New Exception("Both strings must contain something")
        End If

        CharsToDelete = Replace(strToSearch, strToFind, "").Length
        ' The upper bound equals the number of non-overlapping, case-insensitive copies, so the
        ' array has one spare slot that stays 0 and ends the list. For "This is me" and "is": 10
        ' minus 6 is 4, and 4 / 2 is 2, which gives slots for 3, 6 and the trailing 0.
        ReDim intFound(CInt((strToSearch.Length - CharsToDelete) / strToFind.Length))

        intPos = Instr(strToSearch, strToFind, CompareMethod.Text)
        intIndex = 0
        Do Until intPos <= 0
            intFound(intIndex) = intPos
            intIndex = intIndex + 1
            ' Positions are 1-based and found without regard to case. Resuming at intPos +
            ' strToFind.Length skips the match just found, so copies do not overlap.
            intPos = Instr(intPos + strToFind.Length, strToSearch, strToFind, CompareMethod.Text)
        Loop

        Return intFound

    End Function

    Public Function CollectionToDelimitedString(ByVal col As clsCollection(Of Integer), ByVal Delimiter As String) As String
        Dim Res As String = ""
        For Each p In col
            Res = Res & p.ToString & Delimiter
        Next
        ' A Delimiter is appended after each value and the last one is removed, so {1, 2, 3} with
        ' ", " gives "1, 2, 3"; an empty collection gives "".
        If Res.EndsWith(Delimiter) Then Res = Res.Substring(0, Res.Length - Delimiter.Length)
        Return Res
    End Function

    Public Function CollectionToCommaDelimitedString(ByVal col As clsCollection(Of String)) As String
        Dim Res As String = ""
        For Each p In col
            ' Each item is trimmed before the comma is added, so " a" and "b " give "a,b".
            Res = Res & p.Trim & ","
        Next
        If Res.EndsWith(",") Then Res = Res.Substring(0, Res.Length - 1)
        Return Res
    End Function

    Public Function NameToSurnameFirst(ByVal strAuthor As String) As String
        Try
            If strAuthor.Contains(" ") Then
                Dim sAuths() As String = Split(strAuthor, " ", False)
                ' The last space-separated part is moved to the front, followed by a comma with no
                ' space, so "First Middle Last" gives "Last,First Middle". A name without spaces
                ' comes back unchanged, and an exception returns the input.
                strAuthor = sAuths(sAuths.Length - 1)
                strAuthor = strAuthor & ","
                For intIndex As Integer = 0 To sAuths.Length - 2
                    strAuthor = strAuthor & sAuths(intIndex) & " "
                Next
                Return strAuthor.Trim
            Else
                Return strAuthor
            End If
        Catch
            Return strAuthor
        End Try
    End Function

    Public Function RemoveAfter(strSentence As String, strLookFor As String) As String
        Dim intPos As Integer
        ' Cuts at the first match under a case-insensitive current-culture comparison, so
        ' RemoveAfter("Hello World", "o w") returns "Hell". An empty strLookFor is found at index
        ' 0 and gives "".
        intPos = strSentence.IndexOf(strLookFor, 0, strSentence.Length, StringComparison.CurrentCultureIgnoreCase)
        If intPos >= 0 Then
            Return strSentence.Substring(0, intPos)
        Else
            Return strSentence
        End If
    End Function

    Public Function FirstWord(Sentence As String, Optional PlusSecondIfShort As Boolean = False) As String
        'if PlusSecondIfShort is True, and the first two words together are 8 characters or less
        'then the function returns the first and second words
        'e.g. FirstWord("The cat sat on the mat") - returns "The"
        '     FirstWord("The cat sat on the mat",True) - returns "The cat"
        '     FirstWord("Iconoclast",True) - returns "Iconoclast"

        Sentence = Sentence.Trim()
        Dim Words() As String = Split(Sentence, " ")
        Dim CurrentWord As String
        Dim NextWord As String
        For intIndex As Integer = 0 To Words.Length - 1
            If Trim(Words(intIndex)) <> "" Then
                CurrentWord = Trim(Words(intIndex))
                If intIndex < Words.Length - 1 Then
                    NextWord = Trim(Words(intIndex + 1))
                    ' "The cat" is 3 + 3 + 1 = 7 characters, within 8, so both words are returned;
                    ' "Iconoclast" has no next word, so only it is returned. Empty entries from
                    ' repeated spaces are skipped when looking for the first word.
                    If Len(CurrentWord) + Len(NextWord) + 1 <= 8 And PlusSecondIfShort = True Then
                        Return CurrentWord & " " & NextWord
                    End If
                End If
                If CurrentWord.Length > 0 Then Return CurrentWord
            End If
        Next
        Return ""
    End Function

End Class
End Namespace
