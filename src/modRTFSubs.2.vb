Imports System.Text.RegularExpressions
Imports DocumentFormat.OpenXml.Drawing
Imports LibLorbeto.Compat
Imports LibLorbeto.Globals

Namespace LibLorbeto
Public Module modRTFSubs

#Region "RTF to XML"
    ''' <summary>
    ''' Consumes one four-entry record from colDoNotMatch per call: entry 2 is a dotted key and
    ''' entry 3 the text. Each key segment is removed from the text and any remainder is logged. Any
    ''' exception is swallowed.
    ''' </summary>
    Public Sub RTFDebugUnused(ByVal cRTF As clsRTF)
        'This routine checks if there is any RTF text left after we've stripped out all the
        'wanted tags. Anything left should be flagged as it will need stripping out as part
        'of matching by clsMatchTags.
        'Check the dictionary to see if the item should be ignored:
        If cRTF.colDoNotMatch.Count > 0 Then
            Try
                Dim P As String = cRTF.colDoNotMatch(2) 'Key for unwanted text
                Dim S As String = cRTF.colDoNotMatch(3) 'unwanted text
                Dim SP() As String
                Dim Bit As String
                For I As Integer = 1 To 4
                    cRTF.colDoNotMatch.Remove(1)
                Next
                ' Example: key "a.b" and text "a.bc" lose "a." and then "b", leaving "c" to be
                ' logged. Replace removes every occurrence, not just the first.
                SP = Split(P, ".")
                For K As Integer = 0 To SP.Count - 1
                    Bit = SP(K)
                    If K < SP.Count - 1 Then
                        S = Replace(S, Bit & ".", "")
                    Else
                        S = Replace(S, Bit, "")
                    End If
                Next
                If S.Length > 0 Then
                    cLog.AddDebug("Incorrect RTF conversion: " & S)
                End If
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Backslashes must be escaped before braces, or the backslashes added for "{" and "}" would be
    ''' doubled. CRLF is folded to LF before CR is, so one CRLF gives one \par, not two. Example:
    ''' "a{b" gives "{\rtf1a\{b}".
    ''' </summary>
    Public Function PlainTextToRTF(ByVal cRTF As clsRTF, ByVal Plaintext As String) As String
        If String.IsNullOrEmpty(Plaintext) Then Return ""
        Try
            Dim TempText As String = Plaintext
            TempText = Replace(TempText, "\", "\\")
            TempText = Replace(TempText, "{", "\{")
            TempText = Replace(TempText, "}", "\}")
            TempText = "{\rtf1" & TempText
            TempText = Replace(TempText, vbTab, "\tab ")
            TempText = Replace(TempText, vbCrLf, vbLf)
            TempText = Replace(TempText, vbCr, vbLf)
            TempText = Replace(TempText, vbLf, "\par ")
            TempText = TempText & "}"
            'There's a lot of test RTF that this is run on, with no text.
            'Because RTB cannot handle empty paras, we removed the last one.
            If TempText = "{\rtf1\par }" Or TempText = "{\rtf1}" Then
                TempText = ""
            End If
            Return TempText
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Forces first-line indent 80, justified paragraphs, zero left indent and space-after 20. Only
    ''' numbers followed by a backslash (or by a space, for \li) are replaced; negative values such
    ''' as \fi-360 never match.
    ''' </summary>
    Public Function ReformatRTFParaF(ByVal cRTF As clsRTF, ByVal RTFText As String) As String
        If RTFText.Contains("\fi") Then
            Dim R As New Regex("\\fi[0-9]+\\")
            RTFText = R.Replace(RTFText, "\fi80\")
        End If
        If RTFText.Contains("\pard\") Then
            Dim R As New Regex("\\pard\\")
            RTFText = R.Replace(RTFText, "\pard\qj\")
        End If 'Fix any reference to left indent > 0
        If RTFText.Contains("\li") Then
            Dim R As New Regex("\\li[0-9]+\\")
            RTFText = R.Replace(RTFText, "\li0\")
        End If
        If RTFText.Contains("\li") Then
            Dim R As New Regex("\\li[0-9]+[ ]")
            RTFText = R.Replace(RTFText, "\li0 ")
        End If
        If RTFText.Contains("\sa") Then
            Dim R As New Regex("\\sa[0-9]+\\")
            RTFText = R.Replace(RTFText, "\sa20\")
        End If
        Return RTFText
    End Function
#End Region

End Module

End Namespace
