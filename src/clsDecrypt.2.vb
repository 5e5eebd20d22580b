Option Strict On
Option Explicit On

Imports System.Text
Imports LibLorbeto.Compat
Imports LibLorbeto.Globals.modGlobals

Namespace LibLorbeto
Public Class clsDecrypt

    ''' <summary>
    ''' The Ascii flag picks the decoder pair: True reads "&lt;n&gt;" codes with Chr and then shifts
    ''' them by offset, False reads them with ChrW and then parses five-digit groups.
    ''' </summary>
    Public Function DecryptWithUnwrap(Ascii As Boolean, EncodedString As String) As String
        If Ascii Then
            Return DecryptVB6(SafeUnWrap(EncodedString))
        Else
            Return DecryptW(SafeUnWrapW(EncodedString))
        End If
    End Function

    ''' <summary>
    ''' Same as the Ascii = True path of the overload above.
    ''' </summary>
    Public Function DecryptWithUnwrap(EncodedString As String) As String
        Return DecryptVB6(SafeUnWrap(EncodedString))
    End Function

    Public Function DecryptWithUnwrapW(EncodedString As String) As String
        ' An empty input returns "" at once, so neither unwrap nor decode runs.
        If EncodedString = "" Then Return ""
        Return DecryptW(SafeUnWrapW(EncodedString))
    End Function

    'Decrypt a string of encoded characters into it's normal ASCII form.
    'The string passed must contain only encoded characters.
    Public Function DecryptVB6(StringToDecrypt As String) As String
        Dim strOut As New StringBuilder
        Dim DecChar As String = ""
        Dim strEncChar As String
        Dim OrigStr As String
        If StringToDecrypt.Length > 0 Then
            ' Decoding happens only when the first character's code is above 128. Otherwise the
            ' input is returned as is. An empty input leaves DecChar as "".
            If Asc(Left(StringToDecrypt, 1)) > 128 Then
                For intCount As Integer = 1 To Len(StringToDecrypt)
                    strEncChar = Mid(StringToDecrypt, intCount, 1)
                    ' Each code above 100 is shifted down by 100, so 165 becomes 65 ("A"). Codes
                    ' of 100 or less are copied unchanged.
                    If Asc(strEncChar) > 100 Then
                        strOut.Append(Chr(Asc(strEncChar) - 100))
                    Else
                        strOut.Append(Chr(Asc(strEncChar)))
                    End If
                Next
                DecChar = strOut.ToString
            Else
                DecChar = StringToDecrypt
            End If
        End If

        OrigStr = DecChar
        DecChar = System.Web.HttpUtility.HtmlEncode(DecChar)
        ' If encoding gives an empty string, the text from before encoding is kept.
        If DecChar.Length = 0 Then
            DecChar = OrigStr
        End If

        Return DecChar
    End Function

    Public Function DecryptW(StringToDecrypt As String) As String
        Dim strOut As New StringBuilder
        Dim numVal As Integer
        Dim numChar As Char

        ' The input is read as consecutive five-digit decimal groups, so "0007200105" gives 72 and
        ' 105, which is "Hi". The length must therefore be a multiple of five.
        For n As Integer = 1 To StringToDecrypt.Length Step 5
            numVal = CInt(StringToDecrypt.Substring(n - 1, 5))
            Try
                numChar = ChrW(numVal)
            Catch ex As Exception
            End Try
            strOut.Append(numChar)
        Next

        Dim DecChar As String = strOut.ToString

        Dim OrigStr = DecChar
        ' HtmlDecode turns entities such as "&amp;" back into characters. An empty result falls
        ' back to the text as it was before decoding.
        DecChar = System.Web.HttpUtility.HtmlDecode(DecChar)
        If DecChar.Length = 0 Then
            DecChar = OrigStr
        End If

        Return DecChar

    End Function

    ''' <summary>
    ''' Each pass takes the digits between the first "&lt;" and the first "&gt;", converts them with
    ''' Chr, and cuts the string just after that "&gt;". So "&lt;72&gt;&lt;105&gt;" gives "Hi". The
    ''' loop stops when no "&lt;" or no "&gt;" is left.
    ''' </summary>
    Private Function SafeUnWrap(SafeWrappedString As String) As String

        Dim UnString As String = ""

        Try
            Dim Ltr As Integer = Instr(SafeWrappedString, "<")
            Do While Ltr > 0
                Dim Rtr As Integer = Instr(SafeWrappedString, ">")
                If Rtr > 0 Then
                    Dim strTemp As String = Mid(SafeWrappedString, Ltr + 1, (Rtr - Ltr) - 1)
                    UnString &= Chr(CInt(strTemp))
                    SafeWrappedString = Mid(SafeWrappedString, Rtr + 1)
                Else
                    Exit Do
                End If
                Ltr = Instr(SafeWrappedString, "<")
            Loop
        Catch exp As Exception
            ' A non-numeric code is logged, and the characters decoded before it are still
            ' returned.
            cLog.AddAction(exp, System.Reflection.MethodBase.GetCurrentMethod)

        End Try

        Return UnString
    End Function

    Private Function SafeUnWrapW(SafeWrappedString As String) As String
        Dim strOut = ""
        Dim ch As Char
        Dim strNum As String = ""

        Dim unStringBuilder As New StringBuilder

        strOut = ""

        Try
            ' Every character that is not a bracket is gathered as a digit. Each "<" or ">" emits
            ' ChrW of the gathered number, so "<8220>" gives one character. Empty groups such as
            ' "><" emit nothing, and digits after the last bracket are dropped.
            For n As Integer = 1 To SafeWrappedString.Length
                ch = SafeWrappedString.Chars(n - 1)       'n will start at 1
                If Not ch = "<" And Not ch = ">" Then
                    strNum &= ch
                Else
                    If strNum <> "" Then
                        unStringBuilder.Append(ChrW(CInt(strNum)))
                    End If
                    strNum = ""
                End If
            Next
        Catch exp As Exception
            cLog.AddAction(exp, System.Reflection.MethodBase.GetCurrentMethod)
        End Try

        Return unStringBuilder.ToString
    End Function

    Public Function Unobfuscate(MangledString As String) As String
        Dim strChar As String
        Dim MangledOut As String = ""
        ' The first character's code minus 50 sets both the start position and the step. A code of
        ' 52 gives start 2 and step 2, which keeps characters 2, 4, 6 and so on. An empty string
        ' makes Asc throw.
        Dim intStart As Integer = Asc(Left(MangledString, 1)) - 50
        Dim intEnd As Integer = Len(MangledString)
        Dim intSign As Integer = intStart
        For intCount As Integer = intStart To intEnd Step intSign
            strChar = Mid(MangledString, intCount, 1)
            MangledOut &= strChar
        Next
        Return MangledOut
    End Function

End Class
End Namespace
