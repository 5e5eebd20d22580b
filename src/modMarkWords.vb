Imports System.Text.RegularExpressions
Imports System.Text
Imports LibLorbeto.Globals

Namespace LibLorbeto
''' <summary>
''' Marks each listed word in rich text with a chosen colour by wrapping it in colour codes.
''' </summary>
Public Module modMarkWords

    '---------------------------------------------------------------------------
    ' Procedure    :   MarkWords
    ' Description  :   Inserts mark-up directions in to some RTF around all
    '                  incidences of words/word roots listed in a collection.
    '                  Will probably need to be expanded to handle nuances of
    '                  other languages beyond English.
    ' Notes        :   Assumes RTFText comes from a TextBox, with lines
    '                  delimited by vbLf
    ' Called By    :   GetNeedsReviewText; GetOverusedWordsText;
    '                  GetPlaceholdersText; GetRandomsText
    '                  GetTelltaleWordsText
    '---------------------------------------------------------------------------
    '
    Public Function MarkWords(cRTF As clsRTF, RTF As String, colWords As clsCollection(Of String), MarkWithColour As Drawing.Color) As String

        Dim Index As Integer
        Dim Mark As String
        Dim ResetMark As String

        Dim RegEx As Regex
        Dim RegMatches As MatchCollection
        Dim RegMatch As Match

        Dim Key As String
        Dim Replace As String

        Try

            ' Ensure MarkWithColour is a Colour in the RTF Colour Table
            RTF = modColourTable.EnsureColourInRTF(cRTF, RTF, MarkWithColour)

            ' Get MarkWithColour's position in the RTF Colour Table
            Index = modColourTable.GetColourIndex(cRTF, RTF, MarkWithColour)

            ' Prepare the colour mark-up start code
            Mark = "\cfX "

            ' And the colour mark-up reset code
            ResetMark = "\cf0 "

            ' Insert the MarkWithColour's index into the start code
            Mark = Compat.CompatStd.Replace(Mark, "X", Index)

            ' Words in the header groups (font and colour tables, style sheet, information) are not
            ' text; they end where the last of those groups closes.
            Dim HeaderEnd As Integer = 0
            For Each HeaderGroup As Match In Regex.Matches(RTF, "\{\\(fonttbl|colortbl|stylesheet|info)(?>[^{}]+|\{(?<d>)|\}(?<-d>))*(?(d)(?!))\}")
                HeaderEnd = Math.Max(HeaderEnd, HeaderGroup.Index + HeaderGroup.Length)
            Next

            ' Each word is matched case-sensitively and only as a whole word, so roots inside
            ' longer words stay unmarked. With colour index 3 a hit becomes "\cf3 word\cf0 "; the
            ' trailing spaces end the control words.
            For Each sWord As String In colWords

                ' Escape any regular expression code in sWord
                Key = System.Text.RegularExpressions.Regex.Escape(sWord)

                ' Build the replacement string
                Replace = Mark & sWord & ResetMark

                ' Build the expression
                ' A word right after a backslash is a control word such as \par, not text.
                RegEx = New Regex("(?-i)(?<!\\)(\b)(" & Key & ")(\b)")

                ' Find all matches
                RegMatches = RegEx.Matches(RTF)

                ' Work backwards through the matches (to ensure the locations
                ' remain fixed)
                For i As Integer = RegMatches.Count - 1 To 0 Step -1

                    ' Replace with count 1, starting from RegMatch.Index, rewrites only this hit.
                    ' Earlier hits keep their positions because the inserted codes lie after them.
                    RegMatch = RegMatches(i)

                    ' Is this match an exact match?
                    If RegMatch.Value = sWord AndAlso RegMatch.Index >= HeaderEnd Then

                        ' Perform the replace at this particular match
                        RTF = RegEx.Replace(RTF, Replace, 1, RegMatch.Index)

                    End If

                Next i

            Next sWord

            ' Ensure that any new line turns off the mark-up
            RTF = Compat.CompatStd.Replace(RTF, Mark & "\par", Mark.TrimEnd() & "\par")

            ' But also need to leave one space after the marker reset code
            RTF = Compat.CompatStd.Replace(RTF, ResetMark & " \par", ResetMark.TrimEnd() & "\par")

        Catch ex As Exception
            ' On failure the RTF is returned as changed so far, which may already hold the added
            ' colour and some marks.
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try

        Return RTF

    End Function

End Module
End Namespace
