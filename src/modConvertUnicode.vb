Option Explicit On
Option Strict On

Imports System.Text.RegularExpressions
Imports LibLorbeto.Compat

Namespace LibLorbeto
Public Module modConvertUnicode
    Public Function EncodeUnicode(cRTF As clsRTF, ByVal strRTF As String) As String
        Dim strReg As String
        strReg = "[^\x00-\x7F]+" 'This grabs non ANSI strings which must be converted
        Dim r As Regex = New Regex(strReg)
        Dim m As Match 'match object
        Dim CharINT As Integer
        Dim ReplaceString As String = ""
        m = r.Match(strRTF)
        If Not (m.Success) Then
            Return strRTF
        End If
        While m.Success
            ' Converting the matched run to Char keeps only its first character; the rest of the
            ' run is caught on later passes.
            Dim strChar As Char = CType(m.ToString(), Char)
            CharINT = AscW(strChar)

            Try
                If CharINT > &H7F Then
                    If CharINT > 32767 Then CharINT -= 65536

                    'found unicode character - format the string
                    ReplaceString = "\u" & Format(CharINT, "0000") & "?"

                    strRTF = Replace(strRTF, strChar, ReplaceString, 1, -1, CompareMethod.Binary)
                End If
            Catch ex As System.Exception
                'just keep moving
            End Try
            m = r.Match(strRTF)
        End While

        EncodeUnicode = strRTF
    End Function
End Module
End Namespace
