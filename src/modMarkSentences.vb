Option Explicit On
Option Compare Binary

Imports LibLorbeto.Compat
Imports LibLorbeto.Globals.modGlobals

Namespace LibLorbeto
Public Module modMarkSentences
    ''' <summary>
    ''' Closes the last OpenTag in each rtf group that has more OpenTags than CloseTags.
    ''' If the rtf has CloseTags but no OpenTags, the CloseTags are removed.
    ''' </summary>
    ''' <param name="OpenTag"></param>
    ''' <param name="CloseTag"></param>
    ''' <param name="strRTF"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function MarkAllSentencesNEW(cRTF As clsRTF, ByVal OpenTag As String, ByVal CloseTag As String, ByVal strRTF As String) As String
        Dim lngClose As Integer
        Dim strParagraph As String

        If strRTF.IndexOf(OpenTag, IgnoreCase) < 0 And strRTF.IndexOf(CloseTag, IgnoreCase) >= 0 Then
            'if the rtf has no OpenTag but has a CloseTag, then all CloseTags are removed
            strRTF = Replace(strRTF, CloseTag, "")
            Return strRTF
        ElseIf strRTF.IndexOf(OpenTag, IgnoreCase) >= 0 Or strRTF.IndexOf(CloseTag, IgnoreCase) >= 0 Then
            'only process if there are OpenTags or CloseTags

            'STEP: explode the text into its highest level RTF command set
            Dim aryParagraphs() As String = Split(strRTF, "{\")
            For intParagraph As Integer = 0 To aryParagraphs.Length - 1

                strParagraph = aryParagraphs(intParagraph)
                ' Empty pieces come from a leading or doubled "{\". They are kept so the Join
                ' restores them.
                If strParagraph.Length > 0 Then

                    Dim lngOpen As Integer = cText.CountStringInString(strParagraph, OpenTag, CompareMethod.Text)
                    lngClose = cText.CountStringInString(strParagraph, CloseTag, CompareMethod.Text)
                    ' Apart from the \cf0 branch, one CloseTag is added however large the surplus
                    ' is.
                    If lngOpen > lngClose Then
                        'close the last OpenTag: a \cf0 after it becomes the CloseTag, otherwise
                        'the CloseTag goes before the last \par or the last "}", or at the very end
                        If InstrRev(strParagraph, "\cf0", -1, CompareMethod.Binary) > InstrRev(strParagraph, OpenTag, -1, CompareMethod.Binary) Then
                            ' Every "\cf0 " and "\cf0\" in the piece is replaced, not only the
                            ' last one. A \cf0 followed by anything else stays as it is.
                            strParagraph = Replace(strParagraph, "\cf0 ", CloseTag)
                            strParagraph = Replace(strParagraph, "\cf0\", CloseTag & "\")
                        ElseIf strParagraph.EndsWith("}") Or strParagraph.EndsWith("}" & vbCrLf) Then
                            If InstrRev(strParagraph, "\par", -1, CompareMethod.Binary) > 0 Then
                                ' InstrRev is 1-based, so subtracting 1 puts the CloseTag right
                                ' before the last \par. That search also finds \pard.
                                strParagraph = strParagraph.Substring(0, InstrRev(strParagraph, "\par", -1, CompareMethod.Binary) - 1) & CloseTag & strParagraph.Substring(InstrRev(strParagraph, "\par", -1, CompareMethod.Binary) - 1)
                                If strParagraph.EndsWith(vbCrLf & "}" & vbCrLf) Then
                                    strParagraph = Replace(strParagraph, vbCrLf & "}" & vbCrLf, "}" & vbCrLf, strParagraph.Length - 8, -1, CompareMethod.Binary)
                                End If

                            ElseIf strParagraph.EndsWith("}") Then
                                'insert it before the last }
                                strParagraph = strParagraph.Substring(0, strParagraph.Length - 1) & CloseTag & "}"
                            Else
                                'insert it before the last } and its line break
                                strParagraph = strParagraph.Substring(0, strParagraph.Length - 3) & CloseTag & "}" & vbCrLf
                            End If
                        Else
                            'the paragraph does not end with "}", so there is text after the original OpenTag
                            strParagraph = strParagraph & CloseTag
                        End If

                    End If

                    'add it back to the rich text string in the same position
                    aryParagraphs(intParagraph) = strParagraph
                End If
            Next

            'rejoin the paragraphs
            strRTF = Join(aryParagraphs, "{\")
        End If

        ' With neither tag present, the RTF is returned unchanged.
        Return strRTF
    End Function


End Module
End Namespace
