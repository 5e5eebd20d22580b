Imports LibLorbeto.Compat
Imports LibLorbeto.Globals

Namespace LibLorbeto
    ''' <summary>
    ''' Turns encoded strings back into text along two paths. The narrow path reads "&lt;code&gt;"
    ''' groups whose codes may be shifted up by 100; the wide path reads "&lt;code&gt;" groups that
    ''' yield runs of five-digit decimal codes. Both paths end with HtmlDecode.
    ''' </summary>
    Public Class clsDecrypt

        ''' <summary>
        ''' Ascii True takes the narrow path (SafeUnWrap, then DecryptVB6); False takes the wide
        ''' path (SafeUnWrapW, then DecryptW).
        ''' </summary>
        Public Function DecryptWithUnwrap(ByVal Ascii As Boolean, ByVal EncodedString As String) As String
            If Ascii Then
                Return DecryptVB6(SafeUnWrap(EncodedString))
            End If
            Return DecryptW(SafeUnWrapW(EncodedString))
        End Function
        Public Function DecryptWithUnwrap(ByVal EncodedString As String) As String
            Return DecryptVB6(SafeUnWrap(EncodedString))
        End Function
        Public Function DecryptWithUnwrapW(ByVal EncodedString As String) As String
            ' Only this entry point returns "" straight away for empty input.
            If EncodedString = "" Then Return ""
            Return DecryptW(SafeUnWrapW(EncodedString))
        End Function
        Public Function DecryptVB6(ByVal StringToDecrypt As String) As String
            Dim myStr As String
            Dim mySB As New System.Text.StringBuilder
            Dim myDecChar As Char
            Dim myFunStr As String
            myStr = ""
            ' The shift applies only when the first character's code exceeds 128. Each code above
            ' 100 is then lowered by 100, so codes 165 and 66 become 65 and 66; otherwise the text
            ' passes through unchanged.
            If StringToDecrypt.Length > 0 Then
                If Compat.Asc(Compat.Left(StringToDecrypt, 1)) > 128 Then
                    Dim strChar As String
                    For i = 1 To Compat.Len(StringToDecrypt)
                        strChar = Compat.Mid(StringToDecrypt, i, 1)
                        If Compat.Asc(strChar) > 100 Then
                            myDecChar = Compat.Chr(Compat.Asc(strChar) - 100)
                            mySB.Append(myDecChar)
                        Else
                            myDecChar = Compat.Chr(Compat.Asc(strChar))
                            mySB.Append(myDecChar)
                        End If
                    Next
                    myStr = mySB.ToString
                Else
                    myStr = StringToDecrypt
                End If
            End If
            myFunStr = myStr
            ' HtmlDecode turns entities such as "&amp;" into characters. If it gives an empty
            ' result, the undecoded text is kept.
            myStr = System.Web.HttpUtility.HtmlDecode(myStr)
            If myStr.Length = 0 Then myStr = myFunStr
            Return myStr
        End Function
        Public Function DecryptW(ByVal StringToDecrypt As String) As String
            Dim myStr As String
            Dim mySB As New System.Text.StringBuilder
            Dim myDecChar As Char
            Dim curstr As Integer
            Dim myFunStr As String
            ' The input must be made of five-digit decimal groups, so "0006500066" becomes codes
            ' 65 and 66. A length not divisible by 5 makes Substring throw, and CInt throws on
            ' non-digits; neither exception is caught.
            For i = 1 To StringToDecrypt.Length Step 5
                curstr = CInt(StringToDecrypt.Substring(i - 1, 5))
                ' When ChrW rejects a code, myDecChar keeps its previous value. The previous
                ' character, or a zero character at the start, is then appended again.
                Try
                    myDecChar = ChrW(curstr)
                Catch ex As Exception

                End Try
                mySB.Append(myDecChar)
            Next
            myStr = mySB.ToString
            myFunStr = myStr
            myStr = System.Web.HttpUtility.HtmlDecode(myStr)
            If myStr.Length = 0 Then
                Return myFunStr
            End If
            Return myStr
        End Function
        Private Function SafeUnWrap(ByVal SafeWrappedString As String) As String
            Dim StringToReplace As String

            Dim CurrentString As String
            Dim LocationOfStartReplaceChar As Integer
            Dim LocationOfEndReplaceChar As Integer
            StringToReplace = ""
            Try

                LocationOfStartReplaceChar = Compat.Instr(SafeWrappedString, "<", CompatStd.CompareMethod.Text)
Start:
                ' Loops with GoTo: it takes the digits between the first "<" and the first ">",
                ' appends that code as a character, drops everything up to that ">", and searches
                ' again. Text outside the brackets is discarded, and a missing ">" ends the loop
                ' through Exit Try. For example, "<65><66>" gives codes 65 and 66.
                If LocationOfStartReplaceChar > 0 Then
                    'they exist
                    LocationOfEndReplaceChar = Compat.Instr(SafeWrappedString, ">", CompatStd.CompareMethod.Text)
                    If LocationOfEndReplaceChar > 0 Then
                        CurrentString = Compat.Mid(SafeWrappedString, LocationOfStartReplaceChar + 1, LocationOfEndReplaceChar - LocationOfStartReplaceChar - 1)
                        StringToReplace = StringToReplace & Compat.Chr(CType(CurrentString, Integer))
                        SafeWrappedString = Compat.Mid(SafeWrappedString, LocationOfEndReplaceChar + 1)
                    Else
                        Exit Try
                    End If
                    LocationOfStartReplaceChar = Compat.Instr(SafeWrappedString, "<", CompatStd.CompareMethod.Text)
                    GoTo Start
                End If
            Catch ex As Exception
                ' Non-numeric text between the brackets makes CType throw. After logging, the
                ' characters gathered so far are returned.
                cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try
            Return StringToReplace
        End Function
        Private Function SafeUnWrapW(ByVal SafeWrappedString As String) As String
            Dim CurrentString As String = ""
            Dim CurrentChar As Char
            Dim myOut As New System.Text.StringBuilder

            Try
                For i = 1 To SafeWrappedString.Length
                    CurrentChar = SafeWrappedString(i - 1)
                    ' Characters between delimiters are gathered, and either "<" or ">" emits them
                    ' as one ChrW code. So "<65><66>" yields two characters, and the empty run
                    ' between "><" is skipped. Characters after the last delimiter are never
                    ' emitted.
                    If CurrentChar <> "<" And CurrentChar <> ">" Then
                        CurrentString = CurrentString & CurrentChar
                    Else
                        If CurrentString <> "" Then
                            myOut.Append(ChrW(CType(CurrentString, Integer)))
                        End If
                        CurrentString = ""
                    End If
                Next
            Catch ex As Exception
                cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)

            End Try

            Return myOut.ToString()
        End Function

        ''' <summary>
        ''' Keeps every n-th character starting at position n, where n is the first character's code
        ''' minus 50. A first character with code 52 gives n = 2 and positions 2, 4, 6 and onward.
        ''' The input must be non-empty, since Asc throws on an empty string.
        ''' </summary>
        Public Function Unobfuscate(ByVal MangledString As String) As String
            Dim Clean As String
            Dim loopindex As Integer
            Dim StartLoopIndex As Integer
            Dim EndLoopIndex As Integer
            Clean = ""
            loopindex = Compat.Asc(Compat.Left(MangledString, 1)) - 50
            StartLoopIndex = loopindex
            EndLoopIndex = Compat.Len(MangledString)
            For i = StartLoopIndex To EndLoopIndex Step loopindex
                Clean = Clean & Compat.Mid(MangledString, i, 1)
            Next
            Unobfuscate = Clean
        End Function

    End Class

End Namespace
