' Builds an Amazon book search from free text and opens it through cWWW.WebSiteVisit, with the
' caller's associates ID added to the link. The text is reduced to space-separated words. Title
' searches are also pruned of short or numeric words. Only spaces are URL-encoded, and any
' exception is logged through cLog instead of being raised.
Imports LibLorbeto.Compat
Imports LibLorbeto.Compat.CompatStd
Imports LibLorbeto.Globals

Namespace LibLorbeto
Public Class clsAmazon
    Public Sub SeekOnAmazon(SearchString As String, IsNotISBN As Boolean, AssociatesID As String)
        Try

            ' Brackets, hyphens, commas and double quotes become spaces so they separate words
            ' instead of joining them, which also splits a hyphenated ISBN into parts.
            SearchString = Replace(SearchString, "[", " ")
            SearchString = Replace(SearchString, "]", " ")
            SearchString = Replace(SearchString, "-", " ")
            SearchString = Replace(SearchString, ",", " ")
            SearchString = Replace(SearchString, ascii_DblQuote, " ")
            SearchString = Replace(SearchString, " by ", " ") ' common on Gutenberg
            Do While Instr(SearchString, "  ", CompareMethod.Text) > 0
                SearchString = Replace(SearchString, "  ", " ")
            Loop
            SearchString = Trim(SearchString)
            ' For title searches, words of three characters or fewer and any word holding a digit
            ' are blanked, e.g. "Time Machine Wells 1895" keeps Time, Machine and Wells. The
            ' blanked words leave double spaces, which the second collapse loop removes.
            If IsNotISBN Then
                Dim lngPoint As Integer, i As Integer
                Dim arySplit() As String
                arySplit = Split(SearchString, " ")
                For lngPoint = 0 To arySplit.Length - 1
                    If Len(arySplit(lngPoint)) <= 3 Then arySplit(lngPoint) = ""
                    If arySplit(lngPoint) <> "" Then
                        For i = 0 To 9
                            If Instr(arySplit(lngPoint), CStr(i), CompareMethod.Text) > 0 Then
                                arySplit(lngPoint) = ""
                                Exit For
                            End If
                        Next
                    End If
                Next
                SearchString = Join(arySplit, " ")
            End If
            While Instr(SearchString, "  ", CompareMethod.Text) > 0
                SearchString = Replace(SearchString, "  ", " ")
            End While
            SearchString = Replace(SearchString, " ", "%20")

            cWWW.WebSiteVisit("https://www.amazon.com/gp/search?ie=UTF8&keywords=" & SearchString & "&tag=" & AssociatesID & "&index=books&linkCode=ur2&camp=1789&creative=9325")
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Sub
End Class
End Namespace
