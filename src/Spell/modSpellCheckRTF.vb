' Spell-checks RTF or plain text and returns each misspelled word with its position. RTF is first
' reduced to plain text. The text is then cleaned with the shared cSpell instance, split on spaces
' and stripped of surrounding quotes. Each word is tested with cSpell.WordOK, which throws unless
' InitDict has run.
Imports LibLorbeto.Globals

Namespace LibLorbeto.Spell
Public Module modSpellCheckRTF
    Public Function SpellCheckRRTF(ByVal RTF As String) As clsCollection(Of clsTextMatch)
        ' With no dictionaries loaded, an empty collection is returned, so the caller gets no
        ' mistakes rather than every word reported.
        If cSpell.DictAvailable = False Then
            cLog.Add("No dictionaries found. Can't spell check")
            Return New clsCollection(Of clsTextMatch)
        End If
        Try
            Return SpellCheckPlainText(cRTF.RtfToPlainText(RTF, False))
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function SpellCheckPlainText(ByVal strText As String) As clsCollection(Of clsTextMatch)
        'Returns a collection of all words misspelled in the passed text, with their positions.
        Dim colMatch As New clsCollection(Of clsTextMatch)
        Dim objMatch As clsTextMatch

        strText = cSpell.CleanPunctuationF(strText)
        ' The trailing space gives the last word a terminating space, because the loop stops
        ' before checking a word that has none. For example, "Hello wrld " yields "Hello" (0 to
        ' 5), then "wrld" with Loc 6 and Len 4, after which IndexOf from 11 returns -1.
        strText &= " "
        Dim intFrom As Integer = 0
        Dim intUpto As Integer = strText.IndexOf(" ")
        Try
            Do
                Dim strMatch As String
                If intUpto < 0 Then
                    strMatch = strText.Substring(intFrom)
                Else
                    strMatch = strText.Substring(intFrom, intUpto - intFrom)
                End If

                Dim intLen As Integer = strMatch.Length
                If intLen > 0 Then
                    'Strip surrounding quotes
                    strMatch = cText.ConvertFancyQuotes(strMatch)
                    While strMatch.StartsWith("'") Or strMatch.StartsWith(ascii_DblQuote)
                        strMatch = strMatch.Substring(1)
                        ' Leading quotes move Loc forward and trailing ones only shorten Len, so
                        ' "'Z'" at offset 0 gives Loc 1 and Len 1.
                        intFrom += 1
                        intLen -= 1
                    End While
                    While strMatch.EndsWith("'") Or strMatch.EndsWith(ascii_DblQuote)
                        strMatch = strMatch.Substring(0, strMatch.Length - 1)
                        intLen -= 1
                    End While
                    If strMatch.Length > 0 Then
                        If cSpell.WordOK(strMatch) = False Then
                            objMatch = New clsTextMatch
                            ' Loc and Len refer to the cleaned plain text, not to the original
                            ' RTF.
                            objMatch.Loc = intFrom
                            objMatch.Len = intLen
                            objMatch.strMatch = strMatch
                            colMatch.Add(objMatch, "", Nothing, Nothing)
                        End If
                    End If
                End If

                'From one after the space to the end of the text.
                'If we have "from space to upto space" - move past the space.
                intFrom = intUpto + 1
                'And find the next space
                intUpto = strText.IndexOf(" ", intFrom)
            Loop Until intUpto < 0
            SpellCheckPlainText = colMatch
        Catch ex As Exception
            Throw ex
        End Try
    End Function
End Module
End Namespace
