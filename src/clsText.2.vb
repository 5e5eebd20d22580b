' Provides a library of independent string helpers for quoting, trimming, line-break handling,
' case-insensitive searching, word location, punctuation removal, tag stripping and hashing. No
' method changes instance state; the two fields only supply a double-quote character and a
' null-character trim set. Most searches use InStr or InStrRev with CompareMethod.Text, so
' positions are 1-based, case is ignored and 0 means not found. Several methods build on one
' another: ReplaceFirst uses SubstringLocation, Contains uses StringContains, Wordcount can call
' StripBetweenTagsF, and cTrim and TrimcTrim use TrimNull. Many methods catch exceptions and
' return their input unchanged, some logging through cLog first.
Imports LibLorbeto.Compat
Imports LibLorbeto.Web
Imports LibLorbeto.Globals.modGlobals
Imports System.Security.Cryptography
Imports System.Text

Namespace LibLorbeto
Public Class clsText

#Region "Variables"
    ''' <summary>
    ''' AddDoubleQuotes, AddQuotes, RemoveQuotes, StripDblQuotes and RemoveAllPunctuationOLD all
    ''' read this character, so changing it changes what each of them adds or removes.
    ''' </summary>
    Private DblQuote As Char = ascii_DblQuote
    ''' <summary>
    ''' Declared with upper bound 0, this one-element array holds the default Char, the null
    ''' character, and is the trim set that TrimNull passes to TrimEnd.
    ''' </summary>
    Private NullCharArr(0) As Char
#End Region

#Region "Unclassified"

    ''' <summary>
    ''' Finds each whole-word occurrence of every word in colWords and records its 0-based index,
    ''' length and matched text. Results are gathered word by word in collection order, so they are
    ''' not sorted by position, and hits from different words may overlap.
    ''' </summary>
    Public Function GetWordLocations(strText As String, colWords As clsCollection(Of String), MatchCase As Boolean) As clsCollection(Of clsTextMatch)
        Dim col As New clsCollection(Of clsTextMatch)
        Dim myOptions As RegularExpressions.RegexOptions
        ' When MatchCase is True, myOptions keeps its default value of None, so matching is
        ' case-sensitive.
        If MatchCase = False Then
            myOptions = RegularExpressions.RegexOptions.IgnoreCase
        End If
        For i As Integer = colWords.FirstIndex To colWords.LastIndex
            ' Escaping makes characters such as "." or "+" in a word match literally instead of
            ' acting as regex operators.
            Dim strWord As String = RegularExpressions.Regex.Escape(colWords(i))
            ' The optional apostrophe and single letter or digit let "cat" also match "cat's" or
            ' "cats", and the match length includes that suffix. The boundaries stop "cat"
            ' matching inside "category", because no boundary follows either "cat" or "cate".
            Dim myRegex As New RegularExpressions.Regex("(\b)" & strWord & "('?[A-Za-z0-9]?)" & "(\b)", myOptions)
            Dim myMatches As RegularExpressions.MatchCollection
            myMatches = myRegex.Matches(strText)
            For Each myMatch As RegularExpressions.Match In myMatches
                Dim objMatch As New clsTextMatch
                objMatch.Loc = myMatch.Index
                objMatch.Len = myMatch.Length
                objMatch.strMatch = myMatch.Value
                col.Add(objMatch)
            Next
        Next
        Return col
    End Function

    ''' <summary>
    ''' Runs the same loop as GetWordLocations, but the escaped word is the whole pattern, with no
    ''' boundaries or suffix, so words are also found inside longer words. For example, "cat" is
    ''' found in "concatenate" at index 3.
    ''' </summary>
    Public Function GetPlainWordLocations(strText As String, colWords As clsCollection(Of String), MatchCase As Boolean) As clsCollection(Of clsTextMatch)
        Dim col As New clsCollection(Of clsTextMatch)
        Dim myOptions As RegularExpressions.RegexOptions
        If MatchCase = False Then
            myOptions = RegularExpressions.RegexOptions.IgnoreCase
        End If
        For i As Integer = colWords.FirstIndex To colWords.LastIndex
            Dim strWord As String = RegularExpressions.Regex.Escape(colWords(i))
            Dim myRegex As New RegularExpressions.Regex(strWord, myOptions)
            Dim myMatches As RegularExpressions.MatchCollection
            myMatches = myRegex.Matches(strText)
            For Each myMatch As RegularExpressions.Match In myMatches
                Dim objMatch As New clsTextMatch
                objMatch.Loc = myMatch.Index
                objMatch.Len = myMatch.Length
                objMatch.strMatch = myMatch.Value
                col.Add(objMatch)
            Next
        Next
        Return col
    End Function

    ''' <summary>
    ''' Concatenates with +. String concatenation treats a Nothing argument as empty, and on any
    ''' exception the error is logged and "" is returned.
    ''' </summary>
    Public Function JoinStrings(str1 As String, str2 As String) As String
        Dim strResult As String = ""
        Try
            strResult = str1 + str2
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
        Return strResult
    End Function

    Public Function ReplaceFirst(strBody As String, Lookfor As String, ReplaceWith As String) As String
        'Replaces the first instance of Lookfor in strBody with ReplaceWith
        Dim pos As Integer
        Dim sb As New StringBuilder
        ' SubstringLocation gives a 1-based, case-insensitive position, and the "- 1" adjustments
        ' below convert it to the 0-based indexes Substring needs. Example: "abcXYdef" with
        ' Lookfor "xy" gives pos 4, keeps "abc", appends ReplaceWith, then resumes at index 4 + 2
        ' - 1 = 5, which is "def".
        pos = SubstringLocation(strBody, Lookfor, 1)
        If pos > 0 Then
            sb.Append(strBody.Substring(0, pos - 1))
            sb.Append(ReplaceWith)
            sb.Append(strBody.Substring(pos + Len(Lookfor) - 1))
            Return sb.ToString
        Else
            Return strBody
        End If
    End Function

    Public Function ToUpper(strSrc As String) As String
        ' Uses the current culture's casing rules, as ToLower below does.
        Dim strTarget As String = strSrc.ToUpper()
        Return strTarget
    End Function

    Public Function ToLower(strSrc As String) As String
        Dim strTarget As String = strSrc.ToLower
        Return strTarget
    End Function

#End Region

#Region "Delimiters"
    ''' <summary>
    ''' AddDoubleQuotes and AddQuotes produce the same result: BareString with one DblQuote added at
    ''' each end.
    ''' </summary>
    Public Function AddDoubleQuotes(BareString As String) As String
        Return DblQuote + BareString + DblQuote
    End Function

    Public Function AddQuotes(BareString As String) As String
        Return DblQuote + BareString + DblQuote
    End Function

    ''' <summary>
    ''' Removes every double quote anywhere in the string, whereas StripDblQuotes removes at most
    ''' one quote at each end.
    ''' </summary>
    Public Function RemoveQuotes(ByVal StringWithQuotes As String) As String
        Return Replace(StringWithQuotes, DblQuote, "")
    End Function

    Public Function AddSingleQuotes(BareString As String) As String
        Return "'" + BareString + "'"
    End Function
#End Region

#Region "Comparing"

    ''' <summary>
    ''' Trims surrounding whitespace from both strings, then compares them ordinally, ignoring case,
    ''' so " Abc" equals "abc ". A Nothing argument makes Trim throw; the error is logged and False
    ''' is returned.
    ''' </summary>
    Public Function StringsEqual(First As String, Second As String) As Boolean
        StringsEqual = False
        Try
            First = First.Trim
            Second = Second.Trim
            If First.Equals(Second, StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lowercases both strings with the current culture, then tests containment, which gives a
    ''' case-insensitive substring test; an empty Child is always contained. A Nothing argument
    ''' throws, the error is logged, and the function returns the False assigned before the Try.
    ''' </summary>
    Public Function StringContains(Parent As String, Child As String) As Boolean
        Dim strParent As String
        Dim strChild As String

        StringContains = False
        Try
            strParent = Parent.ToLower
            strChild = Child.ToLower
            Return strParent.Contains(strChild)
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Function

#End Region

#Region "location"
    ''' <summary>
    ''' Returns a 1-based, case-insensitive position, or 0 when Child is absent, widened to Long.
    ''' </summary>
    Public Function MyInstr(Parent As String, Child As String) As Long
        Return InStr(1, Parent, Child, CompareMethod.Text)
    End Function

    ''' <summary>
    ''' StartPos is 1-based, and the result is still counted from the start of Parent, not from
    ''' StartPos.
    ''' </summary>
    Public Function SubstringLocation(Parent As String, Child As String, Optional StartPos As Integer = 1) As Integer
        Return InStr(StartPos, Parent, Child, CompareMethod.Text)
    End Function

    Public Function SubstringLocationRev(Parent As String, Child As String, Optional StartPos As Integer = 0) As Integer
        ' A StartPos of 0 or less becomes the length of Parent, so the backward search covers the
        ' whole string. The result is the 1-based start of the last case-insensitive match lying
        ' within the first StartPos characters, or 0.
        If StartPos <= 0 Then
            StartPos = Len(Parent)
        End If
        Return InStrRev(Parent, Child, StartPos, CompareMethod.Text)
    End Function

#End Region

    Public Function RemoveDoubleCharCaseSensitive(ByVal strToCheck As String, ByVal CharToFind As String) As String
        ' The replace pass is repeated because one ordinal pass only halves a run: "a----b" with
        ' "-" becomes "a--b" and then "a-b".
        Do While strToCheck.Contains(CharToFind & CharToFind)
            strToCheck = strToCheck.Replace(CharToFind & CharToFind, CharToFind)
        Loop
        Return strToCheck
    End Function

    ''' <summary>
    ''' Trims any mix of spaces and commas from both ends and leaves inner ones, so " ,a, b,, "
    ''' becomes "a, b".
    ''' </summary>
    Public Function TrimCommasAndSpaces(ByVal TextString As String) As String
        Dim c() As Char = {" ", ","}
        Return TextString.Trim(c)
    End Function

    Public Function TrimChars(ByVal TextString As String, ByVal Chars As String) As String
        Dim c(Chars.Length) As Char
        ' Copies each character of Chars into the trim set, so Chars is treated as a set rather
        ' than a sequence: "xyaxy" with "yx" gives "a".
        For i = 0 To Chars.Length - 1
            c(i) = Chars(i)
        Next
        Return TextString.Trim(c)
    End Function

    ''' <summary>
    ''' Trims any run of straight double and single quotes from both ends. StripDblQuotes instead
    ''' removes at most one quote per end and also recognises the fancy forms.
    ''' </summary>
    Public Function TrimQuotes(TextString As String) As String
        Dim c() As Char = {Chr(34), "'"}
        Return TextString.Trim(c)
    End Function

    ''' <summary>
    ''' Replaces each listed word, matched as a whole word and ignoring case, with "beep", or with
    ''' "beeping" for listed words ending in "ing". Because \b is required on both sides, a stem
    ''' never catches a longer listed form, which is handled by its own entry.
    ''' </summary>
    Public Function RemoveSwearing(ByVal TextString As String) As String
        ' When IsNullOrWhiteSpace reports true, the text is returned at once; the & "" turns
        ' Nothing into an empty string.
        If IsNullOrWhiteSpace(TextString) Then Return TextString & ""
        Dim vDirtyWords() As String = {"fuck", "piss", "shit", "cunt", "fucker", "fucking", "motherfucker"}
        Const strClean As String = "beep"
        Const strCleaning As String = "beeping"
        Dim myOptions As RegularExpressions.RegexOptions = RegularExpressions.RegexOptions.IgnoreCase
        Dim myPattern As String = ""

        For Each strDirtyWord In vDirtyWords
            ' Both branches build the same whole-word pattern; only the replacement text differs.
            If strDirtyWord.EndsWith("ing") Then
                myPattern = "\b" & RegularExpressions.Regex.Escape(strDirtyWord) & "\b"
                TextString = RegularExpressions.Regex.Replace(TextString, myPattern, strCleaning, myOptions)
            Else
                myPattern = "\b" & RegularExpressions.Regex.Escape(strDirtyWord) & "\b"
                TextString = RegularExpressions.Regex.Replace(TextString, myPattern, strClean, myOptions)
            End If
        Next

        Return TextString
    End Function

    ''' <summary>
    ''' Uppercases the first character with the current culture and, when MakeRestLower is True,
    ''' lowercases the rest. "hELLO" gives "Hello"; with MakeRestLower False, "hELLO" gives "HELLO".
    ''' </summary>
    Public Function FirstLetterUpperCase(ByVal TextString As String, MakeRestLower As Boolean) As String
        If IsNullOrWhiteSpace(TextString) Then Return TextString & ""
        If TextString.Length = 1 Then Return TextString.ToUpper
        Dim strFirst As String = TextString.Substring(0, 1).ToUpper
        Dim strRest As String = TextString.Substring(1)
        If MakeRestLower Then strRest = strRest.ToLower
        Return strFirst & strRest
    End Function

    Public Function EatFromEnd(ByVal Content As String, ByVal Chars As String) As String
        Dim c() As Char
        ' An empty Chars returns Content unchanged. This check matters because TrimEnd given an
        ' empty array trims whitespace instead.
        If Chars.Length > 0 Then
            ReDim c(Chars.Length)
            For i = 0 To Chars.Length - 1
                c(i) = CChar(Chars.Substring(i, 1))
            Next
            Return Content.TrimEnd(c)
        Else
            Return Content
        End If
    End Function

    Public Function EatJunkFromEndF(ByVal Content As String) As String
        ' The trim set is space, LF, CR and hyphen, removed from the end only, so "item -" &
        ' vbCrLf becomes "item".
        Dim c() As Char = {" ", vbLf, vbCr, "-"}
        Return Content.TrimEnd(c)
    End Function

    Public Function EatJunkFromStartF(ByVal Content As String) As String
        ' Uses the same four-character set as EatJunkFromEndF, removed from the start only.
        Dim c() As Char = {" ", vbLf, vbCr, "-"}
        Return Content.TrimStart(c)
    End Function

    Public Function EatJunkFromBothEnds(ByVal Content As String) As String
        ' Nothing or empty input gives "" before the same four characters are trimmed from both
        ' ends.
        If String.IsNullOrEmpty(Content) Then Return ""
        Dim c() As Char = {" ", vbLf, vbCr, "-"}
        Return Content.Trim(c)
    End Function

#Region "Contains"
    Public Function Contains(StringToSearch As String, StringToLookFor As String) As Boolean
        ' Delegates to StringContains, so the test ignores case and yields False when either
        ' argument is Nothing.
        If StringContains(StringToSearch, StringToLookFor) Then
            Return True
        Else
            Return False
        End If
    End Function

#End Region

#Region "Trim"

    Public Function TrimNull(ByVal sStringToTrim As String) As String
        ' Removes only trailing null characters; leading or inner nulls and ordinary whitespace
        ' stay.
        Return sStringToTrim.TrimEnd(NullCharArr)
    End Function

    Public Function TrimNullAndAfter(ByVal str As String) As String
        ' Cuts the string at its first null character: "ab" & vbNullChar & "cd" gives "ab", and a
        ' string starting with a null gives "". Input for which IsNullOrWhiteSpace is true returns
        ' "".
        If IsNullOrWhiteSpace(str) Then Return ""
        Try
            If str.Contains(vbNullChar) Then
                If str.IndexOf(vbNullChar) = 0 Then
                    Return ""
                Else
                    Return str.Substring(0, str.IndexOf(vbNullChar))
                End If
            Else
                Return str
            End If
        Catch ex As Exception
            Return str
        End Try
    End Function

    Public Function cTrim(ByVal StringToTrim As String) As String
        ' Behaves exactly like TrimNull; only trailing null characters go.
        Return TrimNull(StringToTrim)
    End Function

#End Region

#Region "Remove"
    Public Function RemoveCRLFFromBothEndsF(ByVal BodyText As String) As String
        ' Each one-character constant is passed as a Char trim argument, so any mix of CR and LF
        ' is removed from both ends.
        Return BodyText.Trim(vbLf, vbCr)
    End Function

    Public Function RemoveLFFromBothEndsF(ByVal BodyText As String) As String
        ' Only LF is trimmed, so "a" & vbCrLf becomes "a" & vbCr.
        Return BodyText.Trim(vbLf)
    End Function

    Public Function RemoveCRLFFromEndF(ByVal BodyText As String) As String
        ' Removes CR and LF from the end in any order and number, so "a" & vbCrLf & vbCrLf becomes
        ' "a".
        Dim strResult As String = BodyText.TrimEnd(vbLf, vbCr)
        If strResult Is Nothing Then strResult = ""
        Return strResult
    End Function

    Public Function RemoveCRLFFromStartF(ByVal BodyText As String) As String
        ' Removes every leading CR and LF, in any order.
        Dim strResult As String = BodyText.TrimStart(vbLf, vbCr)
        If strResult Is Nothing Then strResult = ""
        Return strResult
    End Function

    Public Function RemoveAllCRLFFromStartF(ByVal BodyText As String) As String
        ' Gives the same result as RemoveCRLFFromStartF and StripCRLFFromStart.
        Dim strResult As String = BodyText.TrimStart(vbLf, vbCr)
        If strResult Is Nothing Then strResult = ""
        Return strResult
    End Function

    Public Function RemoveCRFromStartF(ByVal BodyText As String) As String
        ' Only CR is trimmed, so vbCrLf & "a" becomes vbLf & "a".
        Dim strResult As String = BodyText.TrimStart(vbCr)
        If strResult Is Nothing Then strResult = ""
        Return strResult
    End Function

    Public Function StripToFirstCRLF(ByVal BodyText As String) As String
        Dim l As Integer

        ' l is the 1-based position of the CR. Substring(l + 1) skips both the CR and the LF: "ab"
        ' & vbCrLf & "cd" gives l = 3 and Substring(4), which is "cd".
        l = InStr(BodyText, vbCrLf, CompareMethod.Text)
        If l > 0 Then
            BodyText = BodyText.Substring(l + 1)
        End If
        Return BodyText

    End Function

    ''' <summary>
    ''' Keeps the text after the first case-insensitive match of StringToFind: "abXYcd" with "xy"
    ''' gives l = 3 and Substring(3 + 2 - 1 = 4), which is "cd". Text without a match is returned
    ''' unchanged.
    ''' </summary>
    Public Function StripToFirstMatch(ByVal BodyText As String, ByVal StringToFind As String) As String
        Dim l As Integer = InStr(BodyText, StringToFind, CompareMethod.Text)
        If l > 0 Then
            BodyText = BodyText.Substring(l + Len(StringToFind) - 1)
        End If
        Return BodyText
    End Function

    ''' <summary>
    ''' Keeps the text after the last occurrence of StringToFind. MatchCase selects ordinal and
    ''' binary comparison; otherwise case is ignored. If StringToFind is absent, or an exception
    ''' occurs, BodyText is returned as it stands.
    ''' </summary>
    Public Function KeepStringAfter(ByVal BodyText As String, ByVal StringToFind As String, ByVal MatchCase As Boolean) As String
        Dim l As Integer
        Dim strType As StringComparison

        If MatchCase Then
            strType = StringComparison.Ordinal
        Else
            strType = StringComparison.InvariantCultureIgnoreCase
        End If

        Try
            ' Text that ends with StringToFind has nothing after its last occurrence, so "" is
            ' returned directly.
            If BodyText.EndsWith(StringToFind, strType) Then Return ""
            l = InStrRev(BodyText, StringToFind, , If(MatchCase, CompareMethod.Binary, CompareMethod.Text))
            If l > 0 Then
                ' Example: "a/b/c" with "/" gives l = 4, and Substring(4 + 1 - 1 = 4) is "c".
                BodyText = BodyText.Substring(l + StringToFind.Length - 1)
            End If
        Catch ex As Exception
        End Try
        Return BodyText
    End Function

    Public Function RemoveLFFromStartF(ByVal BodyText As String) As String
        ' Only leading LF characters are removed; a leading CR stops the trim.
        Dim strResult As String = BodyText.TrimStart(vbLf)
        If strResult Is Nothing Then strResult = ""
        Return strResult
    End Function

    Public Function StripCRLFFromStart(ByVal BodyText As String) As String
        ' Gives the same result as RemoveCRLFFromStartF; StripCRLFFromEnd below matches
        ' RemoveCRLFFromEndF.
        Dim strResult As String = BodyText.TrimStart(vbLf, vbCr)
        If strResult Is Nothing Then strResult = ""
        Return strResult
    End Function

    Public Function StripCRLFFromEnd(ByVal BodyText As String) As String
        Dim strResult As String = BodyText.TrimEnd(vbLf, vbCr)
        If strResult Is Nothing Then strResult = ""
        Return strResult
    End Function

    Public Function StripCRLFSpaceFromEnd(ByVal BodyText As String) As String
        ' Adds space to the end trim set, so "a " & vbCrLf & " " becomes "a".
        Dim strResult As String = BodyText.TrimEnd(vbLf, vbCr, " ")
        If strResult Is Nothing Then strResult = ""
        Return strResult
    End Function

#End Region

#Region "Sentences"

    Public Function SentenceCase(ByVal TextString As String) As String
        Try
            Dim textinfo As Globalization.TextInfo = Globalization.CultureInfo.CurrentCulture.TextInfo
            If IsNullOrWhiteSpace(TextString) Then Return TextString
            If TextString.Length = 1 Then Return TextString.ToUpper
            ' ToTitleCase capitalises the first letter of every word, not only the sentence's
            ' first, and lowercases the other letters, except in words already written entirely in
            ' capitals: "hello wORLD" gives "Hello World".
            Return textinfo.ToTitleCase(TextString)
        Catch ex As Exception
            Return TextString
        End Try
    End Function
#End Region

#Region "getContentBetweenTags"

    'Returns the location of LookFor
    Public Function TextInstr(MainString As String, LookFor As String) As Integer

        ' Returns a 1-based, case-insensitive position, or 0 when LookFor is absent.
        TextInstr = InStr(1, MainString, LookFor, CompareMethod.Text)

    End Function
#End Region

    ''' <summary>
    ''' Keeps only spaces, ASCII letters, digits and the characters listed in AlsoRetain, in their
    ''' original order: "a-b!c" with "-" gives "a-bc". A Nothing AlsoRetain throws, and
    ''' StringToClean is returned unchanged.
    ''' </summary>
    Public Function RemoveNonAlphaNumericF(StringToClean As String, AlsoRetain As String) As String
        Try
            Dim strResult As New StringBuilder
            Dim strValid As String = " A-Za-z0-9"
            ' Regex.Escape leaves "-" and "]" alone, but inside the brackets they would form a
            ' range or end the class, so they are escaped by hand.
            If AlsoRetain.Length > 0 Then strValid &= RegularExpressions.Regex.Escape(AlsoRetain).Replace("-", "\-").Replace("]", "\]")
            Dim myRegex As New RegularExpressions.Regex("[" & strValid & "]")
            Dim myMatches As RegularExpressions.MatchCollection = myRegex.Matches(StringToClean)
            For Each myMatch As RegularExpressions.Match In myMatches
                strResult.Append(myMatch.Value)
            Next
            Return strResult.ToString
        Catch ex As Exception
            Return StringToClean
        End Try

    End Function

    ''' <summary>
    ''' Keeps characters in the A to Z, a to z and 0 to 9 ranges plus spaces, and keeps underscores
    ''' only when RetainUnderScore is True. The result is then trimmed: " a_b! " gives "a_b", or
    ''' "ab" without underscores.
    ''' </summary>
    Public Function RemoveNonAlphaNumericF(ByVal StringToClean As String, ByVal RetainUnderScore As Boolean) As String
        If Len(StringToClean) = 0 Then Return ""
        Try
            Dim strResult As New StringBuilder
            Dim s As String
            Dim i As Integer

            For i = 0 To Len(StringToClean) - 1
                s = StringToClean.Chars(i)
                Select Case s
                    'A=65  Z Alpha
                    Case "A" To "Z", "a" To "z", "0" To "9", " "
                        strResult.Append(s)
                    Case "_"
                        If RetainUnderScore Then strResult.Append(s)
                End Select
            Next
            Return TrimNull(strResult.ToString).Trim
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return StringToClean
        End Try
    End Function

    ''' <summary>
    ''' Drops characters only until the first letter, digit or space; after that every character is
    ''' kept. The result is trimmed, so "--Hello!" gives "Hello!".
    ''' </summary>
    Public Function RemoveNonAlphaFromStart(ByVal StringToClean As String) As String
        If Len(StringToClean) = 0 Then Return ""
        Try
            Dim strResult As New StringBuilder
            Dim s As String
            Dim i As Integer
            ' Becomes True at the first allowed character and stays True, which switches the Case
            ' Else branch from dropping characters to keeping them.
            Dim blnStart As Boolean = False

            For i = 0 To Len(StringToClean) - 1
                s = StringToClean.Chars(i)
                Select Case s
                    'A=65  Z Alpha
                    Case "A" To "Z", "a" To "z", "0" To "9", " "
                        blnStart = True
                        strResult.Append(s)
                    Case Else
                        If blnStart Then strResult.Append(s)
                End Select
            Next
            Return TrimNull(strResult.ToString).Trim
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return StringToClean
        End Try
    End Function


    Public Function RemoveDblSpaces(ByVal StringToAlter As String) As String
        Try
            ' Collapses runs of spaces only, not tabs or line breaks, to one space: "a   b"
            ' becomes "a b".
            Return System.Text.RegularExpressions.Regex.Replace(StringToAlter, " +", " ")
        Catch ex As Exception
            Return StringToAlter
        End Try
    End Function

    Public Function RemoveDoubleLineFeeds(ByVal StringToAlter As String) As String
        ' CRLF pairs are collapsed first, then LF pairs, so Windows and Unix line endings are both
        ' reduced to single breaks. In a CRLF sequence the CR between the two LFs keeps the LF
        ' pass from touching it.
        StringToAlter = KeepReplacing(StringToAlter, vbCrLf & vbCrLf, vbCrLf)
        StringToAlter = KeepReplacing(StringToAlter, vbLf & vbLf, vbLf)
        Return StringToAlter
    End Function

    Public Function RemoveDblCRLF(ByVal StringToAlter As String) As String
        Dim strResult As String
        ' Only CRLF pairs are collapsed; doubled LFs without CRs stay.
        strResult = KeepReplacing(StringToAlter, vbCrLf & vbCrLf, vbCrLf)
        Return strResult
    End Function

    Public Function RemoveDblLF(ByVal StringToAlter As String) As String
        Dim strResult As String
        ' Only LF pairs are collapsed; CRLF CRLF sequences stay, because a CR separates their LFs.
        strResult = KeepReplacing(StringToAlter, vbLf & vbLf, vbLf)
        Return strResult
    End Function

    Public Function KeepReplacing(ByVal StringToAlter As String, ByVal Find As String, ByVal Replacewith As String) As String
        If IsNullOrWhiteSpace(StringToAlter) Then Return StringToAlter & ""
        Try
            Dim strResult As String = StringToAlter
            ' Replace is repeated until Find no longer occurs, because one pass only halves a run:
            ' four LFs become two, then one. Input for which IsNullOrWhiteSpace is true is
            ' returned before the loop, with Nothing becoming "".
            Do While strResult.Contains(Find)
                strResult = strResult.Replace(Find, Replacewith)
            Loop
            Return strResult
        Catch ex As Exception
            Return StringToAlter
        End Try
    End Function

    Public Function CRLFToSpaces(ByVal StringToAlter As String) As String
        Try
            ' CRLF is replaced first so each pair becomes one space rather than two; lone LF and
            ' CR then each become a space.
            Return StringToAlter.Replace(vbCrLf, " ").Replace(vbLf, " ").Replace(vbCr, " ")
        Catch ex As Exception
            Return StringToAlter
        End Try
    End Function

#Region "quotes"

    'Arse about face I know, but easier to understand.
    Public Function StripDblQuotes(ByVal StringToStrip As String) As String
        If String.IsNullOrEmpty(StringToStrip) Then Return ""

        ' The opening set holds the fancy left double quotes and the straight quote; the closing
        ' set holds the fancy right forms and the straight quote.
        Dim strAll As String = ascii_FancyLeftQuoteDbl & unicode_FancyLeftQuoteDbl & DblQuote
        Dim strAllRight As String = ascii_FancyRightQuoteDbl & unicode_FancyRightQuoteDbl & DblQuote
        Dim chrStart As Char
        Dim chrEnd As Char

        Try
            chrStart = CChar(StringToStrip.Substring(0, 1))
            ' At most one opening quote is removed from the start, and the end is checked
            ' independently, so a string with only a leading quote keeps its end.
            If strAll.Contains(chrStart) Then StringToStrip = StringToStrip.Substring(1)

            ' A string that was just one quote character is now empty, and the Substring below
            ' would throw on it.
            If String.IsNullOrEmpty(StringToStrip) Then Return ""

            chrEnd = CChar(StringToStrip.Substring(StringToStrip.Length - 1, 1))
            If strAllRight.Contains(chrEnd) Then StringToStrip = StringToStrip.Substring(0, StringToStrip.Length - 1)
            Return StringToStrip

        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return StringToStrip
        End Try
    End Function

    Public Function StripSingleQuotes(ByVal StringToStrip As String) As String
        If String.IsNullOrEmpty(StringToStrip) Then Return ""

        ' Follows the same steps as StripDblQuotes, with the single-quote fancy forms and the
        ' apostrophe.
        Dim strAll As String = ascii_FancyLeftQuote & unicode_FancyLeftQuote & "'"
        Dim strAllRight As String = ascii_FancyRightQuote & unicode_FancyRightQuote & "'"
        Dim chrStart As Char
        Dim chrEnd As Char

        Try
            chrStart = CChar(StringToStrip.Substring(0, 1))
            If strAll.Contains(chrStart) Then StringToStrip = StringToStrip.Substring(1)

            If String.IsNullOrEmpty(StringToStrip) Then Return ""

            chrEnd = CChar(StringToStrip.Substring(StringToStrip.Length - 1, 1))
            If strAllRight.Contains(chrEnd) Then StringToStrip = StringToStrip.Substring(0, StringToStrip.Length - 1)
            Return StringToStrip

        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return StringToStrip
        End Try
    End Function

    ''' <summary>Converts fancy quotes in Ascii to UTF</summary>
    Public Function ConvertFancyQuotes(strText As String) As String
        Dim strResult As New StringBuilder
        ' The two strings map by position: the fancy single quotes map to an apostrophe and the
        ' fancy double quotes to ascii_DblQuote. The mapping holds only while each constant is one
        ' character, so that both strings have eight characters.
        Dim strAsciiQuotes As String = ascii_FancyLeftQuote & ascii_FancyRightQuote & ascii_FancyLeftQuoteDbl & ascii_FancyRightQuoteDbl &
                                          unicode_FancyLeftQuote & unicode_FancyRightQuote & unicode_FancyLeftQuoteDbl & unicode_FancyRightQuoteDbl
        Dim strUtfQuotes As String = "''" & ascii_DblQuote & ascii_DblQuote & "''" & ascii_DblQuote & ascii_DblQuote
        Dim p As Integer
        Dim c As Char
        Try
            For Each s As Char In strText
                ' A character found at index p in strAsciiQuotes is replaced by the character at
                ' the same index in strUtfQuotes; any other character is copied unchanged.
                p = strAsciiQuotes.IndexOf(s)
                If p >= 0 Then
                    c = CChar(strUtfQuotes.Substring(p, 1))
                    strResult.Append(c)
                Else
                    strResult.Append(s)
                End If
            Next
            Return strResult.ToString
        Catch ex As Exception
            Return strText
        End Try
    End Function

#End Region

#Region "punctuation"

    Public Function RemovePunctuationFOLD(ByVal StringToClean As String) As String
        ' Delegates to RemoveAllPunctuationOLD.
        Return RemoveAllPunctuationOLD(StringToClean)
    End Function

    Public Function RemoveAllPunctuationOLD(ByVal StringToClean As String) As String
        ' Removes each listed character anywhere in the string, then trims outer whitespace: "Hi,
        ' it's me!" gives "Hi its me".
        Dim strIn As String = StringToClean
        Try
            strIn = strIn.Replace(",", "")
            strIn = strIn.Replace("!", "")
            strIn = strIn.Replace(":", "")
            strIn = strIn.Replace(".", "")
            strIn = strIn.Replace("?", "")
            strIn = strIn.Replace("-", "")
            strIn = strIn.Replace("--", "")
            strIn = strIn.Replace("'", "")
            strIn = Replace(strIn, DblQuote, "")
            strIn = strIn.Trim
            Return strIn
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return StringToClean
        End Try
    End Function

    ''' <summary>
    ''' Preserve is checked first, so its characters survive even when they are punctuation or
    ''' symbols: "a-b+c!" with "+" gives "ab+c". A Nothing Preserve throws, and the input is
    ''' returned unchanged.
    ''' </summary>
    Public Function RemoveAllPunctuationNEW(ByVal StringToClean As String, ByVal Preserve As String) As String
        Dim objSB As New StringBuilder
        Try
            For Each c As Char In StringToClean
                If Preserve.Contains(c) Then
                    objSB.Append(c)
                Else
                    If Not Char.IsPunctuation(c) AndAlso Not Char.IsSymbol(c) Then
                        objSB.Append(c)
                    End If
                End If
            Next
            Return objSB.ToString
        Catch ex As Exception
            Return StringToClean
        End Try
    End Function

    ''' <summary>
    ''' Drops every character that Char.IsPunctuation or Char.IsSymbol reports, so "$5.00!" gives
    ''' "500".
    ''' </summary>
    Public Function RemoveAllPunctuationNEW(ByVal StringToClean As String) As String
        Dim objSB As New StringBuilder
        Try
            For Each c As Char In StringToClean
                If Not Char.IsPunctuation(c) AndAlso Not Char.IsSymbol(c) Then
                    objSB.Append(c)
                End If
            Next
            Return objSB.ToString
        Catch ex As Exception
            Return StringToClean
        End Try
    End Function

    Public Function CleanCRLFF(ByVal StringToClean As String) As String
        ' Delegates to CRLFToSpaces, so each line break becomes one space.
        Return CRLFToSpaces(StringToClean)
    End Function

    ''' <summary>
    ''' Removes every CR and LF with nothing in their place, so "a" &amp; vbCrLf &amp; "b" becomes
    ''' "ab"; CRLFToSpaces substitutes spaces instead.
    ''' </summary>
    Public Function StripCRLF(ByVal StringToClean As String) As String
        Dim objSB As New StringBuilder
        Dim strCRLF As String = vbCr & vbLf
        Try
            For Each c As Char In StringToClean
                If Not strCRLF.Contains(c) Then
                    objSB.Append(c)
                End If
            Next
            Return objSB.ToString
        Catch ex As Exception
            Return StringToClean
        End Try
    End Function
#End Region

    ''' <summary>
    ''' The CompareMethod parameter defaults to Text, making the count case-insensitive. Each new
    ''' search starts one character after the last match, so matches may overlap: "aaa" with "aa"
    ''' finds positions 1 and 2 and returns 2.
    ''' </summary>
    Public Function CountStringInString(ByVal BigString As String, ByVal ToFind As String, Optional CompareMethod As CompareMethod = CompareMethod.Text) As Integer
        'Does not add 1 for items not found
        Try
            Dim p As Integer

            p = InStr(BigString, ToFind, CompareMethod)
            CountStringInString = 0

            If p > 0 Then
                Do
                    CountStringInString += 1
                    p = InStr(p + 1, BigString, ToFind, CompareMethod)
                Loop Until p = 0
            End If
            ' Exit Function returns the count accumulated in the function name.
            Exit Function
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return 0
        End Try
    End Function

    Public Function Wordcount(StringToCheck As String) As Integer
        'This tends to be the one IWB uses
        Dim i As Integer = Wordcount(StringToCheck, False)
        Return i
    End Function

    Public Function Wordcount(StringToCheck As String, ExcludeComments As Boolean) As Integer
        Try
            'This is incredibly unreliable.
            'If reapplying please ensure it counts only words.
            'Especially with html/xml strings.

            If ExcludeComments Then
                StringToCheck = StripBetweenTagsF(StringToCheck, "/*", "*/")
            End If

            Dim StringValue() As Char
            Dim intWordCount As Integer = 0
            Dim nChar As Char
            Dim PreviousChar As Char = "-"
            Dim IsDash As Char = "-"
            Dim IsDash1 As Char = Chr(150)
            Dim IsDash2 As Char = Chr(151)
            If StringToCheck.Length = 0 Then Return 0

            StringValue = StringToCheck.ToCharArray()
            intWordCount = 0
            ' Starting as a space means separators at the very start of the text add no words.
            PreviousChar = " "c

            For Each nChar In StringValue
                ' A word is counted at each change from a non-separator to a separator. Spaces,
                ' CR, LF, "-" and the two characters from Chr(150) and Chr(151) all act as
                ' separators.
                If nChar = " " Then
                    If PreviousChar <> " " Then intWordCount = intWordCount + 1
                ElseIf nChar = vbCr Or nChar = vbLf Or nChar = IsDash Or nChar = IsDash1 Or nChar = IsDash2 Then
                    ' Turning the separator into a space makes PreviousChar a space, so a
                    ' following separator is not counted again: "one - two" counts 1 before adding
                    ' the last word, giving 2.
                    nChar = " "c
                    If PreviousChar <> " " Then intWordCount = intWordCount + 1
                End If
                PreviousChar = nChar 'points @ potential double spaces/CRLF sep.
            Next

            ' Text with no counted separator is one word; otherwise 1 is added for the final word,
            ' which has no separator after it.
            If intWordCount = 0 Then
                intWordCount = 1
            Else
                'Add +1, assuming last word not followed by space.
                intWordCount = intWordCount + 1
            End If
            Return intWordCount
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return 0
        End Try

    End Function

    Public Function StripBetweenTagsF(ByVal StringToAlter As String, ByVal StartTag As String _
                                      , ByVal EndTag As String) As String
        ' rustic code, can be improved!
        ' Handles multiple occurances of the tags in the string.
        ' Assumes StartTag goes with earliest EndTag, which is true in all the cases
        ' I'm going to use.
        ' Note: This code is not idiot-proof.  It should work for balanced <tag> ...
        ' much computing </tag>s with tag of different types.
        ' For example: these make sense to me:
        ' "<b><i>Look</i></b>"    "<b>Look<i>me here"
        ' these not:               "Look <i>me here</n>" "look </i>me here</n>"
        ' If you need this, it is best to use a tag extractor module out
        ' of one of the RFC compliance modules, e.g, Tidy.
        ' Currently, I only strip comments using this method, with StartTag = "/*"
        ' and EndTag = "*/" and strip Textareahtml from FinalBody with
        ' StartTag = "<textareahtml" & strVA & and EndTag = "</textareahtml>"

        Dim k, StartPos, EndPos As Integer
        Dim sCurrTag As String
        Dim n As Integer

        Try
            ' The result is set to the input before the guards, so the Exit Function on an empty
            ' tag returns StringToAlter unchanged.
            StripBetweenTagsF = StringToAlter
            If StringToAlter Is Nothing Then Return ""
            If StartTag = "" Or EndTag = "" Then Exit Function
            ' Nothing input returns "" on the line above; whitespace-only input also returns "".
            If StringToAlter.Trim.Length = 0 Then Return ""

            k = Len(StartTag)
            n = Len(EndTag)

            Do
                StartPos = InStr(1, StringToAlter, StartTag, CompareMethod.Text)
                If StartPos > 0 Then
                    EndPos = InStr(StartPos + 1, StringToAlter, EndTag, CompareMethod.Text)
                    If EndPos > 0 Then
                        ' Extract string between first occurance of StartTag and first
                        ' occurance of EndTag after that string.  Note that if there are
                        ' three StartTags in a row, for example, then the strings will be
                        ' deleted between {(st1, et1), (st2, et1), (st3,et1)}
                        ' Trouble could arrise if the string was of the form
                        ' st1, st2, st3, et1, et2, et3, e.g., st1, st2, et2, st3, et3, et1
                        ' but I want a fast solution here. If the Start Tags are good html like
                        ' <!-- --> then there is no trouble at all.
                        sCurrTag = Mid(StringToAlter, StartPos, EndPos + n - StartPos)
                        ' Replace with its default binary comparison removes every identical copy
                        ' of the cut block at once; the next pass then finds the next start tag.
                        StringToAlter = Replace(StringToAlter, sCurrTag, "")
                    End If
                End If
            Loop Until StartPos = 0 Or EndPos = 0
            Return StringToAlter
        Catch ex As Exception
            Return StringToAlter
        End Try

    End Function

    Public Function TrimcTrim(ByVal StringToTrim As String) As String
        ' Trailing null characters are removed first, then whitespace from both ends.
        Return TrimNull(StringToTrim).Trim
    End Function

    ''' <summary>
    ''' Splits text into lines by one separator. CRLF is collapsed to CR and used when present;
    ''' otherwise LF is used if present, or else CR. When the text contains CRLF, any lone LF stays
    ''' inside its element. Text without the separator becomes a one-element array.
    ''' </summary>
    Public Function TextStringToArray(ByVal strText As String) As String()
        Dim s As String = vbCr
        If InStr(strText, vbCrLf, CompareMethod.Text) > 0 Then
            'Lf is generally sent as vbCrLf, despite the split failing with vbCrLf
            strText = Replace(strText, vbCrLf, vbCr)
        Else
            If InStr(strText, vbLf, CompareMethod.Text) > 0 Then
                s = vbLf
            End If
        End If
        If strText.Contains(s) Then
            Return Split(strText, s)
        Else
            Dim a(0) As String
            a(0) = strText
            Return a
        End If
    End Function

    Public Function TextStringToArray(ByVal strText As String, ByVal Delimiter As String, ByVal CaseSensitive As Boolean) As String()
        Return Split(strText, Delimiter, CaseSensitive)
    End Function

    Public Function CRLF2CR(ByVal strText As String) As String
        'I think Splits .NET Regex void this.
        If InStr(strText, vbCrLf, CompareMethod.Text) > 0 Then
            ' CRLF pairs are converted first, so each becomes one CR. If any CRLF exists, lone LFs
            ' are left as they are; only text without CRLF has its LFs converted.
            strText = Replace(strText, vbCrLf, vbCr)
        ElseIf InStr(strText, vbLf, CompareMethod.Text) > 0 Then
            strText = Replace(strText, vbLf, vbCr)
        End If
        Return strText
    End Function

    Public Function CRLF2LF(ByVal strText As String) As String
        'I think Splits .NET Regex void this.
        If InStr(strText, vbCrLf, CompareMethod.Text) > 0 Then
            ' CRLF pairs are converted first, so each becomes one LF. If any CRLF exists, lone CRs
            ' are left as they are.
            strText = Replace(strText, vbCrLf, vbLf)
        ElseIf InStr(strText, vbCr, CompareMethod.Text) > 0 Then
            strText = Replace(strText, vbCr, vbLf)
        End If
        Return strText
    End Function

    ''' <summary>
    ''' Replaces markers in turn with OpenReplace and CloseReplace, found without regard to case.
    ''' With an odd count, the last OpenReplace has no CloseReplace after it.
    ''' </summary>
    Public Function ReplaceAlternatingMarkers(ByVal txtString As String, ByVal Marker As String, OpenReplace As String, CloseReplace As String) As String
        '      DIM
        '     $txtString = "This is a txtString waiting for spell".
        '        $txtString = preg_replace("/spell/", "<em>", $txtString, 1).
        '        $txtString = preg_replace("/spell/", "</em>", $txtString, 1).
        '        $txtString = "This is a txtString <em>waiting</em> for spell".
        Dim i As Integer
        ' Text without the marker is returned unchanged before any building starts.
        If InStr(txtString, Marker, CompareMethod.Text) = 0 Then Return txtString
        Try
            Dim strResult As New StringBuilder
            Dim Open As Boolean = False
            ' s is the 0-based start of text not yet copied; j keeps the previous marker's
            ' position so that, after the loop, it points at the last marker.
            Dim s As Integer = 0
            Dim j As Integer
            Try
                Do
                    j = i
                    i = InStr(i + 1, txtString, Marker, CompareMethod.Text)
                    If j = 0 Then j = i
                    If i > 0 Then
                        ' Trace: "a*b*c" with "*" gives markers at 2 and 4. The loop appends "a",
                        ' OpenReplace, "b" and CloseReplace, and the tail from index 4 adds "c".
                        strResult.Append(txtString.Substring(s, i - s - 1))
                        s = i + Len(Marker) - 1
                        If Open Then
                            strResult.Append(CloseReplace)
                            Open = False
                        Else
                            strResult.Append(OpenReplace)
                            Open = True
                        End If
                    End If
                Loop Until i = 0
                'Add what's left.
                If j > 0 Then strResult.Append(txtString.Substring(j + Len(Marker) - 1))
            Catch ex As Exception
                ' An error here is logged and the partial result built so far is returned.
                cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try
            Return strResult.ToString
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
            ' Errors outside the building loop are logged and then rethrown to the caller.
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Within each block from OpenBlock to its first CloseBlock, every Lookfor is replaced with
    ''' ReplaceWith, and the result is written back to Markup by reference. False means the split
    ''' found no OpenBlock; Markup is then left untouched.
    ''' </summary>
    Public Function ReplaceWithinBlocks(ByRef Markup As String, ByVal OpenBlock As String, ByVal CloseBlock As String, ByVal Lookfor As String, ByVal ReplaceWith As String) As Boolean
        Try
            Dim arrChunks(-1) As String
            Dim strChunk As String
            Dim p As Integer
            Dim strFind As String
            Dim strResult As New StringBuilder

            ReplaceWithinBlocks = True

            arrChunks = Split(Markup, OpenBlock, False)
            If arrChunks.Length > 1 Then
                Dim IsFirst As Boolean = True
                For Each strChunk In arrChunks
                    If IsFirst Then
                        ' The first chunk comes before any OpenBlock, so it is kept as it is.
                        IsFirst = False
                    ElseIf strChunk.Contains(CloseBlock) Then
                        ' Example: "x[a-b]y" with "[", "]", "-" and "+" gives the chunks "x" and
                        ' "a-b]y". p is 4, strFind "a-b" becomes "a+b", and the chunk is rebuilt
                        ' as "[a+b]y", so Markup becomes "x[a+b]y".
                        p = InStr(strChunk, CloseBlock, CompareMethod.Text)
                        strFind = Left(strChunk, p - 1)
                        ' Mid from p keeps CloseBlock and the text after it, so only the block's
                        ' inside is changed.
                        strChunk = Mid(strChunk, p)
                        'Hard replace, no need for indenting
                        strFind = Replace(strFind, Lookfor, ReplaceWith)
                        strChunk = OpenBlock & strFind & strChunk
                    Else
                        ' A block that is never closed is kept, OpenBlock included, as it is.
                        strChunk = OpenBlock & strChunk
                    End If
                    strResult.Append(strChunk)
                Next
                Markup = strResult.ToString
            Else
                Return False
            End If
            Return True
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Locates the position of the first character matched rather than the entire string.
    ''' </summary>
    Public Function FindFirst(ByVal StringToSearch As String, ByVal strChars As String) As Integer
        ' Returns the lowest 1-based position of any character in strChars, ignoring case, or -1
        ' when none occurs: "hello" with "lo" gives 3.
        Dim minPosition As Integer = -1
        Dim currentPosition As Integer

        For i As Integer = 0 To strChars.Length - 1
            currentPosition = InStr(StringToSearch, strChars(i), CompareMethod.Text)
            If currentPosition > 0 Then
                If minPosition <= 0 Then
                    minPosition = currentPosition
                Else
                    If currentPosition < minPosition Then
                        minPosition = currentPosition
                    End If
                End If
            End If
        Next

        Return minPosition
    End Function

    Public Function CalculateMD5Hash(ByVal strInput As String) As String
        ' Step 1, calculate MD5 hash from input
        Dim md5 As MD5 = MD5.Create()
        Dim strBytes As Byte() = Encoding.ASCII.GetBytes(strInput)
        Dim strHash As Byte() = md5.ComputeHash(strBytes)

        ' Step 2, convert byte array to hex string
        Dim strResult As New StringBuilder()
        For i As Integer = 0 To strHash.Length - 1
            ' "X2" writes two uppercase hex digits per byte, keeping any leading zero, so byte 10
            ' becomes "0A".
            strResult.Append(strHash(i).ToString("X2"))
        Next

        Return strResult.ToString()
    End Function

    ''' <summary>
    ''' Returns the 1-based start of each match, ignoring case. Searching again past the match skips
    ''' overlapping matches, as the array size counts. Both strings must be non-empty or an exception is thrown.
    ''' </summary>
    Public Function FindEvery(ByVal strToSearch As String, ByVal strToFind As String) As Integer()
        Dim c As Integer
        Dim j As Integer
        Dim i As Integer

        If strToFind.Length = 0 Or strToSearch.Length = 0 Then Throw New Exception("Both strings must contain something")
        'This code is designed to count the maximum length of the integer array it spits out rather than the number of locations actually found.
        c = Replace(strToSearch, strToFind, "").Length
        ' The array size comes from how much text a case-insensitive Replace removes. Example: "abab" with
        ' "ab" leaves length 0, so c = (4 - 0) / 2 = 2.
        c = CInt((strToSearch.Length - c) / strToFind.Length)   'Count of possible locations
        Dim arrResult() As Integer
        ' An upper bound of c gives c + 1 slots; slots after the last match found stay 0.
        ReDim arrResult(c)

        c = 0
        j = InStr(strToSearch, strToFind, CompareMethod.Text)
        Do Until j <= 0
            arrResult(i) = j
            i += 1
            ' The next search starts after the whole match, so "aaaa" with "aa" records 1 and 3.
            j = InStr(j + strToFind.Length, strToSearch, strToFind, CompareMethod.Text)
        Loop
        Return arrResult
    End Function

    Public Function CollectionToCommaDelimitedString(ByVal col As clsCollection(Of String)) As String
        Dim strResult As String = ""
        ' Each item is trimmed, and items are joined with commas, with the last comma removed: "
        ' a" and "b " give "a,b". An empty collection gives "".
        For Each s As String In col
            strResult &= s.Trim & ","
        Next
        If strResult.EndsWith(",") Then
            strResult = strResult.Substring(0, strResult.Length - 1)
        End If
        Return strResult
    End Function

    Public Function NameToSurnameFirst(ByVal strAuthor As String) As String
        Dim arr() As String
        Try
            ' Moves the last space-separated part to the front, followed by a comma with no space.
            ' "First Middle Last" gives "Last,First Middle" after the trailing space is trimmed. A
            ' name without a space is returned unchanged.
            If strAuthor.Contains(" ") Then
                arr = Split(strAuthor, " ", False)
                strAuthor = arr(arr.Length - 1)
                strAuthor &= ","
                For i = 0 To arr.Length - 2
                    strAuthor &= arr(i) + " "
                Next
                Return strAuthor.Trim
            Else
                Return strAuthor
            End If
        Catch ex As Exception
            Return strAuthor
        End Try
    End Function

End Class

End Namespace
