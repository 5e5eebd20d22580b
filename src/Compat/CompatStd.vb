Imports System.Text
Imports System.Text.RegularExpressions
Imports LibLorbeto.Globals

Namespace LibLorbeto.Compat
    ''' <summary>
    ''' Re-creates Visual Basic runtime string helpers on top of .NET String and Regex. Positions
    ''' are 1-based as in the VB runtime, and the search helpers give 0 for "not found". Text
    ''' comparisons use the current culture and ignore case, while Binary comparisons are ordinal.
    ''' </summary>
    Public Module CompatStd

        Public ReadOnly Property Now As DateTime
            Get
                Return DateTime.Now
            End Get
        End Property

#Region "clsString String Manipulation"
        ''' <summary>
        ''' Forwards to SplitSJ, so blank pieces can be dropped and the separator can be several
        ''' characters long.
        ''' </summary>
        Public Function [Split](ByVal String1 As String, ByVal String2 As String, ByVal CaseSensitive As Boolean, ByVal RemoveBlankEntries As Boolean) As String()
            Return SplitSJ(String1, String2, CaseSensitive, RemoveBlankEntries)
        End Function
        Public Function [Split](ByVal String1 As String, ByVal String2 As String, ByVal CaseSensitive As Boolean) As String()
            Return SplitSJ(String1, String2, CaseSensitive, False)
        End Function
        Public Function [Split](ByVal String1 As String, ByVal String2 As String, Count As Integer, ByVal CaseSensitive As Boolean) As String()
            ' Count is the most parts given back, in both branches.
            If CaseSensitive Then
                Return String1.Split(New String() {String2}, Count, StringSplitOptions.None)
            End If
            ' Regex.Escape makes every separator character literal, so the pattern only relaxes
            ' case and is not read as a regular expression.
            Return New Regex(Regex.Escape(String2), RegexOptions.IgnoreCase).Split(String1, Count)
        End Function
        Public Function [Split](ByVal String1 As String, ByVal String2 As String, Count As Integer) As String()
            Return String1.Split(New String() {String2}, Count, StringSplitOptions.None)
        End Function
        ''' <summary>
        ''' The whole Separators string is one separator, not a set of separator characters.
        ''' Matching is ordinal and blank pieces are kept.
        ''' </summary>
        Public Function [Split](ByVal StringToSplit As String, ByVal Separators As String) As String()
            Return StringToSplit.Split(New String() {Separators}, StringSplitOptions.None)
        End Function
        ''' <summary>
        ''' Gives the pieces of strData between occurrences of Sep. With RemoveBlankEntries True,
        ''' "a,,b" split on "," yields {"a","b"}; with it False, {"a","","b"}. Matches never
        ''' overlap, because each new search starts just past the previous match.
        ''' </summary>
        Public Function SplitSJ(ByVal strData As String, ByVal Sep As String, ByVal CaseSensitive As Boolean, ByVal RemoveBlankEntries As Boolean) As String()

            Dim myCompareMethod As CompareMethod
            Dim myIndex As Integer
            Dim myIndexHS As Integer
            Dim myLength As Integer
            Dim arrOut() As String
            Dim myResult As Integer
            Dim mySepLen As Integer
            Dim colBoundaries As ObjectModel.Collection(Of Integer)
            Dim myStart As Integer
            Dim myBoundaryCount As Long
            Dim strMyString As String
            Dim myTmpColSplit As clsCollection(Of String)

            myCompareMethod = CompareMethod.Text
            If CaseSensitive Then myCompareMethod = CompareMethod.Binary
            ' Fast path for a one-character separator when blanks are kept and case cannot matter,
            ' either because the compare is case-sensitive or because the character has no upper
            ' or lower form. CType takes Sep's only character.
            If Sep.Length = 1 AndAlso Not RemoveBlankEntries AndAlso (CaseSensitive OrElse Sep.ToUpper = Sep.ToLower) Then
                Return strData.Split(CType(Sep, Char))
            End If
            ' When there is no match at all, the result is a one-element array holding the whole
            ' input.
            If Instr(strData, Sep, myCompareMethod) = 0 Then
                ReDim arrOut(0)
                arrOut(0) = strData
                Return arrOut
            End If

            Try

                colBoundaries = New ObjectModel.Collection(Of Integer)
                myResult = 0
                mySepLen = Sep.Length
                ' Each stored boundary is the 1-based start of a separator. Searching again at
                ' myResult + Sep.Length skips the match just found. For "xABy" and "ab", ignoring
                ' case, the loop stores 2, and the next search from 4 finds nothing.
                Do
                    If myResult = 0 Then
                        myResult = Instr(strData, Sep, myCompareMethod)
                    Else
                        myResult = Instr(CType(myResult + Sep.Length, Int32), strData, Sep, myCompareMethod)
                    End If
                    If myResult > 0 Then
                        colBoundaries.Add(myResult)
                    End If
                Loop While myResult <> 0
                ' This closing entry gives the last piece its own pass. That pass takes everything
                ' after the last separator with Substring(myStart), so this value is never used
                ' there as a length.
                colBoundaries.Add(strData.Length - 1)

                myBoundaryCount = colBoundaries.Count()
                If myBoundaryCount = 0 Then
                    Return {strData}
                End If

                myTmpColSplit = New clsCollection(Of String)
                strMyString = ""
                myIndexHS = CType(myBoundaryCount, Int32) - 1
                myIndex = 0
                myStart = 0
                For Each myResult In colBoundaries
                    ' myResult - 1 is the 0-based index of the separator, so this is the number of
                    ' characters from myStart up to it. For "a,,b" the boundaries are 2, 3 and the
                    ' closing 3. The first pass takes length 1 ("a"), the second takes length 0
                    ' (""), and the last takes Substring(3), which is "b".
                    myLength = myResult - (myStart + 1)
                    '   Trap the final iteration
                    If myIndex < myIndexHS Then
                        strMyString = strData.Substring(myStart, myLength)
                    Else
                        strMyString = strData.Substring(myStart)
                    End If
                    If strMyString.Length > 0 Or Not RemoveBlankEntries Then myTmpColSplit.Add(strMyString, "", Nothing, Nothing)
                    myIndex += 1
                    ' Moves to the 0-based index just after the separator, which is (myResult - 1)
                    ' + mySepLen.
                    myStart = myResult + mySepLen - 1
                Next
                ' When every piece was blank and dropped, the input itself is returned whole. For
                ' example, ",," split on "," with RemoveBlankEntries gives {",,"}.
                If myTmpColSplit.Count() = 0 Then
                    ReDim arrOut(0)
                    arrOut(0) = strData
                Else
                    ReDim arrOut(myTmpColSplit.Count() - 1)
                    ' Reads the collection at indices 1 through Count and writes each item one
                    ' slot lower in the 0-based array.
                    For myIndexHS = 1 To myTmpColSplit.Count()
                        arrOut(myIndexHS - 1) = myTmpColSplit.Item(myIndexHS)
                    Next
                End If
                Return arrOut

            Catch ex As Exception
                ' The exception is passed to cLog together with this method's identity, then
                ' rethrown unchanged so callers still see it.
                cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
                Throw
            End Try

        End Function
        Public Function Join(ByVal Array() As String, ByVal Sep As String) As String
            Return String.Join(Sep, Array)
        End Function
        Public Function Join(ByVal Array() As String, ByVal Sep As String, ByVal OmitBlanks As Boolean) As String
            ' When OmitBlanks is set, only Nothing and empty items are dropped; whitespace-only
            ' items stay.
            Return String.Join(Sep, Array.Where(Function(item) Not OmitBlanks OrElse Not String.IsNullOrEmpty(item)))
        End Function
        Public Function Len(ByVal String1 As String) As Integer
            Return If(String1 Is Nothing, 0, String1.Length())
        End Function
        Public Function Left(ByVal String1 As String, ByVal Length As Integer) As String
            Try
                ' These two guards keep Substring in range. Nothing, an empty string or a
                ' non-positive Length gives "", and a Length past the end gives the whole string.
                If String1 Is Nothing OrElse String1.Length = 0 OrElse Length <= 0 Then Return ""
                If Length >= String1.Length Then Return String1
                Return String1.Substring(0, Length)
            Catch ex As Exception
                cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
                Return ""
            End Try
        End Function
        Public Function Mid(ByVal String1 As String, ByVal Index As Integer) As String
            If String1 Is Nothing Then Return ""
            If Index > 0 And Index <= String1.Length Then
                Return String1.Substring(Index - 1)
            End If
            Return ""
        End Function
        Public Function Mid(ByVal String1 As String, ByVal Index As Integer, ByVal Length As Integer) As String
            If String1 Is Nothing Then Return ""
            If Index > 0 And Index <= String1.Length Then
                If Length < 0 Then
                    Return String1.Substring(Index - 1)
                Else
                    ' Length is clamped to the characters left from Index, so Mid("abcde", 4, 10)
                    ' takes Substring(3, 2), which is "de". A negative Length takes the rest of
                    ' the string.
                    Return String1.Substring(Index - 1, Math.Min(Length, String1.Length - Index + 1))
                End If
            End If
            Return ""
        End Function
        ''' <summary>
        ''' Defaults to Text, so searches ignore case unless Binary is passed. SplitSJ reaches this
        ''' overload for its first search.
        ''' </summary>
        Public Function Instr(ByVal LookIn As String, ByVal LookFor As String, Optional ByVal CompareMethod As CompareMethod = CompareMethod.Text) As Integer
            Try
                Return Instr(1, LookIn, LookFor, CompareMethod)
            Catch ex As Exception
                Return 0
            End Try
        End Function
        ''' <summary>
        ''' Gives the 1-based position of String2 at or after Start, or 0. Instr(3, "abcabc", "BC")
        ''' with Text runs IndexOf from index 2, finds 4, and returns 5.
        ''' </summary>
        Public Function Instr(ByVal Start As Integer, ByVal String1 As String, ByVal String2 As String, Optional ByVal CompareMethod As CompareMethod = CompareMethod.Text) As Integer
            Try
                If String1 Is Nothing OrElse String1.Length = 0 Then Return 0
                If String2 Is Nothing OrElse String2.Length = 0 Then Return 0
                If Start <= 0 Then Start = 1
                Dim stringComparison As StringComparison
                If CompareMethod = CompareMethod.Binary Then
                    stringComparison = StringComparison.Ordinal
                Else
                    stringComparison = StringComparison.CurrentCultureIgnoreCase
                End If
                ' IndexOf gives -1 when the text is absent, so adding 1 yields 0. A Start beyond
                ' the end makes IndexOf throw, and the Catch turns that into 0 as well.
                Return String1.IndexOf(String2, Start - 1, stringComparison) + 1
            Catch ex As Exception
                Return 0
            End Try
        End Function
        Public Function Val(ByVal String1 As String) As Double
            If String1 Is Nothing Then Return 0
            Try
                Return Convert.ToDouble(String1)
            Catch ex As Exception
                Try
                    Dim myTmp As String = ""
                    Dim myChar As String
                    ' Takes the longest leading run of digits and dots, skipping a leading "-" and
                    ' putting it back afterwards. "12.5kg" gives 12.5 and "-3x" gives -3.
                    ' IsNumeric here is this module's own, tested on one character at a time.
                    For myIndex = If(String1.StartsWith("-"), 2, 1) To String1.Length
                        myChar = Mid(String1, myIndex, 1)
                        If IsNumeric(myChar) Or myChar = "." Then
                            myTmp += myChar
                        Else
                            Exit For
                        End If
                    Next
                    If String1.StartsWith("-") Then myTmp = "-" & myTmp
                    Return Convert.ToDouble(myTmp)
                Catch exx As Exception
                    ' With no usable prefix, as in "abc", myTmp is empty and the result is 0.
                    Return 0
                End Try
            End Try
        End Function
        Public Function Asc(ByVal String1 As String) As Integer
            Try
                ' Convert.ToInt16 gives the UTF-16 code of the first character. An empty string
                ' throws on Chars(0) and codes above 32767 overflow Int16; both exceptions are
                ' rethrown.
                Return Convert.ToInt16(String1.Chars(0))
            Catch ex As Exception
                Throw
            End Try
        End Function
        Public Function Chr(ByVal Value As Integer) As Char
            Try
                ' Convert.ToChar throws for values outside 0 to 65535, and the exception is
                ' rethrown.
                Return Convert.ToChar(Value)
            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Unlike Instr, this defaults to Binary, an ordinal and case-sensitive compare. It returns
        ''' the 1-based start of the last match, or 0.
        ''' </summary>
        Public Function InstrRev(ByVal String1 As String, ByVal String2 As String, Optional ByVal Start As Integer = -1, _
                                    Optional ByVal CompareMethod As CompareMethod = CompareMethod.Binary) As Integer
            If String1 Is Nothing Then Return 0
            Dim StrComp As StringComparison
            If CompareMethod = CompareMethod.Binary Then
                StrComp = StringComparison.Ordinal
            Else
                StrComp = StringComparison.CurrentCultureIgnoreCase
            End If
            Try
                ' A positive Start searches backward from that 1-based position; otherwise the
                ' whole string is searched. Any exception, such as a Start beyond the end, gives
                ' 0.
                If Start > 0 Then
                    Return String1.LastIndexOf(String2, Start - 1, StrComp) + 1
                Else
                    Return String1.LastIndexOf(String2, StrComp) + 1
                End If
            Catch ex As Exception
                Return 0
            End Try
        End Function
        ''' <summary>
        ''' This three-argument form passes Text, so it ignores case, while the longer form defaults
        ''' to Binary. A three-argument call binds here rather than to the form with optional
        ''' parameters.
        ''' </summary>
        Public Function Replace(ByVal Expression As String, _
                                ByVal Find As String, _
                                ByVal Replacement As String) As String
            Return Replace(Expression, Find, Replacement, 1, -1, CompareMethod.Text)
        End Function
        Public Function Replace(ByVal Expression As String, _
                                ByVal Find As String, _
                                ByVal Replacement As String, _
                                Optional ByVal Start As Integer = 1, _
                                Optional ByVal Count As Integer = -1, _
                                Optional ByVal CompareMethod As CompareMethod = CompareMethod.Binary) As String
            Dim myRegEx As Regex
            Dim myRegExOptions As RegexOptions
            Dim myRepl As String
            Try
                If Find Is Nothing OrElse Find.Length = 0 Then Return Expression
                ' Start is 1-based, and 0 is taken as 1.
                If Start = 0 Then Start = 1
                If CompareMethod = CompareMethod.Text Then myRegExOptions = myRegExOptions Or RegexOptions.IgnoreCase
                myRegEx = New Regex(Regex.Escape(Find), myRegExOptions)
                ' Doubling each "$" stops Regex.Replace from reading substitutions such as $1 in
                ' Replacement, so the replacement is inserted literally.
                myRepl = Replacement.Replace("$", "$$")
                ' A Count of -1 replaces every match. Text before startat is kept in the result
                ' but never replaced, so Replace("aXaXa", "x", "-", 3, -1, CompareMethod.Text)
                ' gives "aXa-a".
                Return myRegEx.Replace(input:=Expression, replacement:=myRepl, count:=Count, startat:=Start - 1)
            Catch ex As Exception
                Throw
            End Try
        End Function
        Public Function Format(ByVal I As Integer) As String
            Return I.ToString.Trim
        End Function
        Public Function Format(ByVal D As Double) As String
            Return D.ToString.Trim
        End Function
        Public Function Format(ByVal S As Single) As String
            Return S.ToString.Trim
        End Function
        Public Function Str(ByVal I As Integer) As String
            Return I.ToString.Trim
        End Function
        Public Function Str(ByVal D As Double) As String
            Return D.ToString.Trim
        End Function
        ''' <summary>
        ''' A format string the type rejects raises FormatException. That exception is logged and
        ''' the default ToString is used instead; the other Format overloads that take a format
        ''' string behave the same way.
        ''' </summary>
        Public Function Format(ByVal dDate As Date, ByVal FormatString As String) As String
            Try
                Return dDate.ToString(FormatString)
            Catch ex As Exception
                cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
                Return dDate.ToString
            End Try
        End Function
        Public Function Format(ByVal iVal As Integer, ByVal FormatString As String) As String
            Try
                Return iVal.ToString(FormatString)
            Catch ex As Exception
                cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
                Return iVal.ToString
            End Try
        End Function
        Public Function Format(ByVal dVal As Double, ByVal FormatString As String) As String
            Try
                Return dVal.ToString(FormatString)
            Catch ex As Exception
                cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
                Return dVal.ToString
            End Try
        End Function
        Public Function Format(ByVal sVal As Single, ByVal FormatString As String) As String
            Try
                Return sVal.ToString(FormatString)
            Catch ex As Exception
                cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
                Return sVal.ToString
            End Try
        End Function
        ''' <summary>
        ''' Gives uppercase hexadecimal without padding. Negative values show their two's-complement
        ''' bits, so -1 gives "FFFFFFFF".
        ''' </summary>
        Public Function Hex(ByVal Value As Integer) As String
            Return Value.ToString("X")
        End Function
        ''' <summary>
        ''' LocaleID is used as a code page number. The text is converted from UTF-16 into that
        ''' encoding and back, so characters the encoding cannot hold come back as its replacement,
        ''' and GetEncoding(0) gives the platform default. A code page that GetEncoding rejects is
        ''' logged and the input is returned unconverted.
        ''' </summary>
        Public Function StrConv(ByVal str As String, ByVal Conversion As VbStrConv, _
                                Optional ByVal LocaleID As Integer = 0) As String
            Dim myEnc As System.Text.Encoding
            Dim mySrc As System.Text.Encoding
            Dim mySrcByt() As Byte
            Dim myDstByt() As Byte
            Try
                myEnc = System.Text.Encoding.GetEncoding(LocaleID)
                mySrc = System.Text.Encoding.Unicode
                mySrcByt = mySrc.GetBytes(str)
                myDstByt = System.Text.Encoding.Convert(mySrc, myEnc, mySrcByt)
                str = myEnc.GetString(myDstByt)
                ' Then the case conversion asked for; ProperCase holds both the Uppercase and the
                ' Lowercase bits.
                Dim myCase As Globalization.TextInfo = Globalization.CultureInfo.CurrentCulture.TextInfo
                ' Testing ProperCase first keeps it from being taken as Uppercase alone. For
                ' example, "hELLO wORLD" is lowered to "hello world" and then title-cased to
                ' "Hello World". The Wide, Narrow, kana and Chinese flags change nothing here.
                If (Conversion And VbStrConv.ProperCase) = VbStrConv.ProperCase Then Return myCase.ToTitleCase(myCase.ToLower(str))
                If (Conversion And VbStrConv.Uppercase) = VbStrConv.Uppercase Then Return myCase.ToUpper(str)
                If (Conversion And VbStrConv.Lowercase) = VbStrConv.Lowercase Then Return myCase.ToLower(str)
                Return str
            Catch ex As Exception
                cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
                Return str
            End Try
        End Function
        Public Function Trim(ByVal strToTrim As String) As String
            Return strToTrim.Trim()
        End Function
        ''' <summary>
        ''' Returns True when the text parses as Int32, or failing that as Double, both using the
        ''' current culture. Double.TryParse also accepts exponents such as "1e3". Nothing or an
        ''' empty string gives False.
        ''' </summary>
        Public Function IsNumeric(ByVal strToCheck As String) As Boolean
            Dim myRV As Boolean = False
            Try
                If Int32.TryParse(strToCheck, Nothing) Then
                    Return True
                End If
            Catch ex1 As Exception
                cLog.AddAction(ex1, System.Reflection.MethodBase.GetCurrentMethod)
            End Try
            Try
                If Double.TryParse(strToCheck, Nothing) Then myRV = True
            Catch ex2 As Exception
                cLog.AddAction(ex2, System.Reflection.MethodBase.GetCurrentMethod)
            End Try
            Return myRV
        End Function
        Public Function IsDate(ByVal strToCheck As String) As Boolean
            Dim myRV As Boolean = False
            Try
                ' DateTime.TryParse uses the current culture, so the result for the same text
                ' depends on that culture's date formats.
                If DateTime.TryParse(strToCheck, Nothing) Then myRV = True
            Catch ex As Exception
                cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try
            Return myRV
        End Function
        Public Function Space(ByVal HowMany As Integer) As String
            Return New String(" "c, HowMany)
        End Function
        Public Function IsNullOrWhiteSpace(ByVal strContent As String) As Boolean
            Return String.IsNullOrWhiteSpace(strContent)
        End Function

        ''' <summary>
        ''' Binary maps to ordinal comparison. Text maps to a current-culture, case-ignoring compare
        ''' in Instr and InstrRev, and to RegexOptions.IgnoreCase in Replace.
        ''' </summary>
        Public Enum CompareMethod
            Binary = 0
            Text = 1
        End Enum
        ''' <summary>
        ''' These are bit-flag values; StrConv acts only on the case bits 1 and 2.
        ''' </summary>
        Public Enum VbStrConv
            None = 0
            Uppercase = 1
            Lowercase = 2
            ProperCase = 3
            Wide = 4
            Narrow = 8
            Katakana = 16
            Hiragana = 32
            SimplifiedChinese = 256
            TraditionalChinese = 512
            LinguisticCasing = 1024
        End Enum

#End Region

    End Module

End Namespace
