Option Strict On
Option Explicit On

Imports System.Text
Imports System.Text.RegularExpressions
Imports LibLorbeto.Globals.modGlobals

Namespace LibLorbeto.Compat
Public Module CompatStd

    ''' Get the current date and time
    Public ReadOnly Property Now() As Date
        Get
            Return Date.Now
        End Get
    End Property


    ''' Splits a string into a string array
    Public Function Split(String1 As String, String2 As String, CaseSensitive As Boolean, RemoveBlankEntries As Boolean) As String()
        Return SplitSJ(String1, String2, CaseSensitive, RemoveBlankEntries)
    End Function

    ''' Splits a string into a string array
    Public Function Split(String1 As String, String2 As String, CaseSensitive As Boolean) As String()
        Return SplitSJ(String1, String2, CaseSensitive, False)
    End Function

    ''' Splits a String into a String array
    Public Function Split(String1 As String, String2 As String, Count As Integer, CaseSensitive As Boolean) As String()
        ' Count is the most parts given back, in both branches.
        If CaseSensitive Then
            Return String1.Split(New String() {String2}, Count, StringSplitOptions.None)
        Else
            Return New Regex(Regex.Escape(String2), RegexOptions.IgnoreCase).Split(String1, Count)
        End If
    End Function

    ''' Splits a String into a String array
    Public Function Split(String1 As String, String2 As String, Count As Integer) As String()
        Return String1.Split(New String() {String2}, Count, StringSplitOptions.None)
    End Function

    ''' Splits a String into a String array
    Public Function Split(String1 As String, String2 As String) As String()
        Return String1.Split(New String() {String2}, StringSplitOptions.None)
    End Function

    Public Function SplitSJ(strData As String, Sep As String, CaseSensitive As Boolean, RemoveBlankEntries As Boolean) As String()
        SplitSJ = Nothing

        Dim CompareType As CompatStd.CompareMethod = CompatStd.CompareMethod.Text
        If CaseSensitive Then CompareType = CompatStd.CompareMethod.Binary

        ' The one-character shortcut is taken only where it gives what the full path gives.
        If Sep.Length = 1 AndAlso Not RemoveBlankEntries AndAlso (CaseSensitive OrElse Sep.ToUpper = Sep.ToLower) Then
            SplitSJ = strData.Split(CChar(Sep))
            Exit Function
        End If

        If Not Instr(strData, Sep, CompareType) > 0 Then
            Dim tmp(0) As String
            tmp(0) = strData
            Return tmp
        End If

        Try
            Dim Locations As New System.Collections.ObjectModel.Collection(Of Integer)
            Dim loc As Integer = 0
            Dim sepLen As Integer = Sep.Length
            Do
                If loc = 0 Then
                    loc = Instr(strData, Sep, CompareType)
                Else
                    loc = Instr(loc + Sep.Length, strData, Sep, CompareType)
                End If
                If loc > 0 Then
                    Locations.Add(loc)
                End If
            Loop Until loc = 0

            ' The text after the last separator, even an empty one, is the last part.
            Locations.Add(strData.Length - 1)

            Dim intSep As Integer = Locations.Count

            If intSep = 0 Then
                Dim tmp(0) As String
                tmp(0) = strData
                Return tmp
            End If

            Dim lArrayInfo As New clsCollection(Of String)

            Dim IntVal As Integer

            Dim next_sep As Integer = intSep - 1

            Dim NewData As String = ""
            Dim last_loc = 0          'location of last separator
            Dim i = 0

            For Each loc In Locations

                IntVal = loc - (last_loc + 1)

                If i < next_sep Then
                    NewData = If(strData.Substring(last_loc, IntVal), "")
                Else
                    NewData = If(strData.Substring(last_loc), "")
                End If

                If NewData.Length > 0 Or CBool(Not RemoveBlankEntries) Then
                    lArrayInfo.Add(NewData, "", Nothing, Nothing)
                End If

                i += 1
                last_loc = loc + sepLen - 1
            Next

            If lArrayInfo.Count = 0 Then
                Dim tmp(0) As String
                tmp(0) = strData
                Return tmp
            End If

            Dim tmpAry(lArrayInfo.Count - 1) As String

            For i = 1 To lArrayInfo.Count
                tmpAry(i - 1) = lArrayInfo.Item(i)
            Next

            Return tmpAry

        Catch exp As Exception
            cLog.AddAction(exp, System.Reflection.MethodBase.GetCurrentMethod)
            Throw exp
        End Try

    End Function

    ''' The function receives an array of strings and combines them into a single string
    Public Function Join(Array() As String, Sep As String) As String
        ' The separator goes only between the elements.
        Return String.Join(Sep, Array)
    End Function

    ''' OmitBlanks -> Blank elements are omitted from the returned string.
    Public Function Join(Array() As String, Sep As String, OmitBlanks As Boolean) As String
        ' The separator goes only between the elements that are kept.
        Return String.Join(Sep, Array.Where(Function(Str) OmitBlanks = False Or Not Str = ""))
    End Function


    ''' Returns the total number of characters in a string. Returns 0 for NULL string and error
    Public Function Len(String1 As String) As Integer
        Try
            Return String1.Length
        Catch exp As Exception

            Return 0
        End Try

    End Function

    ''' Returns the number of characters from the left side of a string. Returns "" for a null string or invalid length
    Public Function Left(String1 As String, Length As Integer) As String
        Try
            If String1.Length = 0 Then Return ""
            If Length <= 0 Then Return ""
            Return String1.Substring(0, Length)
        Catch exp As Exception
            cLog.AddAction(exp, System.Reflection.MethodBase.GetCurrentMethod)
            Return ""
        End Try
    End Function

    ''' Returns part of a string starting at the Index and Length characters to the right.
    Public Function Mid(String1 As String, Index As Integer) As String
        If Index > 0 And Index <= String1.Length Then
            Return String1.Substring(Index - 1)
        Else
            Return ""
        End If
    End Function

    ''' Returns part of a string starting at the Index and Length characters to the right
    Public Function Mid(String1 As String, Index As Integer, Length As Integer) As String
        If Index > 0 And Index <= String1.Length Then
            If Length < 0 Then
                Return String1.Substring(Index - 1)
            End If
            ' No more than the rest of the text is taken.
            Return String1.Substring(Index - 1, Math.Min(Length, String1.Length - Index + 1))
        Else
            Return ""
        End If
    End Function


    ''' Returns the location of the first occurrence count starting from the first occurrence in String1
    Public Function Instr(String1 As String, String2 As String, Optional CompareMethod As CompareMethod = CompareMethod.Text) As Integer
        Try
            Return Instr(1, String1, String2, CompareMethod)
        Catch exp As Exception

            Return 0
        End Try

    End Function

    ''' Returns the location of the first occurrence count starting from the first occurrence in String1
    Public Function Instr(Start As Integer, String1 As String, String2 As String, Optional CompareMethod As CompareMethod = CompareMethod.Text) As Integer
        Dim compare As StringComparison = Nothing

        Try

            If String1 Is Nothing Then
                Instr = 0
                Exit Function
            End If

            If String1.Length = 0 Then
                Instr = 0
                Exit Function
            End If

            If String2.Length = 0 Then
                Instr = 0
                Exit Function
            End If

            If String2 Is Nothing Then
                Instr = 0
                Exit Function
            End If

            If Start <= 0 Then Start = 1

            If CompareMethod = CompareMethod.Binary Then
                compare = StringComparison.CurrentCulture
            Else
                compare = StringComparison.CurrentCultureIgnoreCase
            End If

            Return String1.IndexOf(String2, Start - 1, compare) + 1

        Catch exp As Exception
            Return 0
        End Try

    End Function

    ''' Convert a string to a double
    Public Function Val(String1 As String) As Double
        Try
            Return Convert.ToDouble(String1)
        Catch exp As Exception
            'The conversion did not work
            Try
                Dim strOut As String = ""
                Dim strChar As String
                Dim intFirst As Integer = 1
                If String1.StartsWith("-") Then intFirst = 2
                For intCount As Integer = intFirst To String1.Length
                    strChar = Mid(String1, intCount, 1)
                    If IsNumeric(strChar) Or strChar = "." Then
                        strOut &= strChar
                    Else
                        Exit For
                    End If
                Next
                If String1.StartsWith("-") Then
                    'Keep sign
                    strOut = "-" & strOut
                End If
                Return Convert.ToDouble(strOut)
            Catch exp2 As Exception
                'There is nothing more to do: text with no number in front gives 0
                Return 0
            End Try
        End Try
    End Function

    ''' Converts the first character in a string to its ACSII value
    Public Function Asc(String1 As String) As Integer
        Try
            Dim c As Char = String1.Chars(0)

            Return Convert.ToInt16(c)

        Catch exp As Exception
            Throw exp
        End Try
    End Function

    ''' Converts an ASCII value to its character
    Public Function Chr(Value As Integer) As Char
        Try
            Return Convert.ToChar(Value)
        Catch exp As Exception
            Throw exp
        End Try
    End Function

    ''' Returns the position of the last occurrence of a string
    Public Function InstrRev(String1 As String, String2 As String, Optional Start As Integer = -1, Optional CompareMethod As CompareMethod = CompareMethod.Binary) As Integer
        Dim compare As StringComparison = Nothing


        If String1 Is Nothing Then
            Return 0
        End If

        If CompareMethod = CompareMethod.Binary Then
            compare = StringComparison.CurrentCulture
        Else
            compare = StringComparison.CurrentCultureIgnoreCase
        End If

        Try
            If Start > 0 Then
                Return String1.LastIndexOf(String2, Start - 1, compare) + 1
            Else
                Return String1.LastIndexOf(String2, compare) + 1
            End If

        Catch exp As Exception
            Return 0
        End Try

    End Function

    ''' Replace a portion of a string with another string
    Public Function Replace(Expression As String, Find As String, Replacement As String) As String
        Return Replace(Expression, Find, Replacement, 1, -1, CompareMethod.Text)
    End Function

    ''' Replace a portion of a string with another string
    Public Function Replace(Expression As String, Find As String, Replacement As String, Optional Start As Integer = 1, Optional Count As Integer = -1, Optional CompareMethod As CompareMethod = CompareMethod.Binary) As String
        Try
            If Start = 0 Then Start = 1
            Dim options As RegexOptions
            If CompareMethod = CompareMethod.Text Then
                options = options Or RegexOptions.IgnoreCase
            End If

            Dim regEx As New Regex(Regex.Escape(Find), options)

            Replacement = Replacement.Replace("$", "$$")
            Replace = regEx.Replace(Expression, Replacement, Count, Start - 1)
        Catch exp As Exception
            Throw exp
        End Try
    End Function

    ''' Format an integer
    Public Function Format(I As Integer) As String
        Return I.ToString.Trim
    End Function

    Public Function Format(D As Double) As String
        Return D.ToString.Trim
    End Function

    Public Function Format(S As Single) As String
        Return S.ToString.Trim
    End Function

    Public Function Str(I As Integer) As String
        Return I.ToString.Trim
    End Function

    Public Function Str(D As Double) As String
        Return D.ToString.Trim
    End Function

    Public Function Format(dDate As Date, FormatString As String) As String
        Try
            Return dDate.ToString(FormatString)
        Catch exp As Exception
            cLog.AddAction(exp, System.Reflection.MethodBase.GetCurrentMethod)
            Return dDate.ToString
        End Try
    End Function

    Public Function Format(iVal As Integer, FormatString As String) As String
        Try
            Return iVal.ToString(FormatString)
        Catch exp As Exception
            cLog.AddAction(exp, System.Reflection.MethodBase.GetCurrentMethod)
            Return iVal.ToString
        End Try
    End Function

    Public Function Format(dVal As Double, FormatString As String) As String
        Try
            Return dVal.ToString(FormatString)
        Catch exp As Exception
            cLog.AddAction(exp, System.Reflection.MethodBase.GetCurrentMethod)
            Return dVal.ToString
        End Try
    End Function

    Public Function Format(sVal As Single, FormatString As String) As String
        Try
            Return sVal.ToString(FormatString)
        Catch exp As Exception
            cLog.AddAction(exp, System.Reflection.MethodBase.GetCurrentMethod)
            Return sVal.ToString
        End Try
    End Function

    ''' Convert an integer to a string of the hexadecimal value
    Public Function Hex(Value As Integer) As String
        Return Value.ToString("X")
    End Function

    ''' Converts a string to another string of the same value
    Public Function StrConv(str As String, Conversion As VbStrConv, Optional LocaleID As Integer = 0) As String
        'Not a perfect replacement, but helps with some RTF conversion.
        Try
            Dim encSource As Text.Encoding = Text.Encoding.GetEncoding(LocaleID)
            Dim encUnicode As Text.Encoding = Text.Encoding.Unicode

            Dim b() As Byte
            Dim i() As Byte

            'Save the string into a unicode byte array
            b = encUnicode.GetBytes(str)

            'Convert the unicode byte array to the target character set
            i = Text.Encoding.Convert(encUnicode, encSource, b)

            Return encSource.GetString(i)
        Catch exp As Exception
            cLog.AddAction(exp, System.Reflection.MethodBase.GetCurrentMethod)
            Return str
        End Try
    End Function


    ''' This function returns a string without any leading or trailing spaces.
    Public Function Trim(strToTrim As String) As String
        Return strToTrim.Trim
    End Function

    ''' Finds out whether a string is a number
    Public Function IsNumeric(strToCheck As String) As Boolean
        Dim result As Boolean = False
        'Try integer
        Try
            If Integer.TryParse(strToCheck, New Integer) Then
                Return True
            End If
        Catch exp As Exception
            cLog.AddAction(exp, System.Reflection.MethodBase.GetCurrentMethod)
            'not an integer
        End Try
        'try double
        Try
            If Double.TryParse(strToCheck, New Double) Then
                Return True
            End If
        Catch exp As Exception
            cLog.AddAction(exp, System.Reflection.MethodBase.GetCurrentMethod)
            'Not a double, not numeric
        End Try
    End Function

    ''' Checks if a variant/string/char can be converted to datetime
    Public Function IsDate(strToCheck As String) As Boolean
        Dim result As Boolean = False
        Try
            If Date.TryParse(strToCheck, New Date) Then
                Return True
            End If
        Catch exp As Exception
            cLog.AddAction(exp, System.Reflection.MethodBase.GetCurrentMethod)
            'not a date
        End Try
    End Function

    ''' Fills a string with spaces
    Public Function Space(HowMany As Integer) As String
        Return New String(" "c, HowMany)
    End Function

    ''' Determines whether the specified string is null, an empty string, or contains only whitespace characters
    Public Function IsNullOrWhiteSpace(strContent As String) As Boolean
        Return String.IsNullOrWhiteSpace(strContent)
    End Function

    Public Enum CompareMethod
        Binary
        Text
    End Enum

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

End Module
End Namespace
