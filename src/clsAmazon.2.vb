Option Strict On
Option Explicit On
Imports System.Reflection
Imports LibLorbeto.Compat
Imports LibLorbeto.Compat.CompatStd
Imports LibLorbeto.Globals

Namespace LibLorbeto
    Public Class clsAmazon
        Public Sub SeekOnAmazon(ByVal SearchString As String, ByVal IsNotISBN As Boolean, ByVal AssociatesID As String)
            ' Goes on to amazon site for search on author name or other keys
            Try
                SearchString = Replace(SearchString, "[", " ")
                SearchString = Replace(SearchString, "]", " ")
                SearchString = Replace(SearchString, "-", " ")
                SearchString = Replace(SearchString, ",", " ")
                SearchString = Replace(SearchString, ConstPublic.ascii_DblQuote, " ")
                SearchString = Replace(SearchString, " by ", " ")
                ' This loops because one Replace pass turns three spaces into two, so it repeats
                ' until no double space remains.
                Do While InStr(SearchString, "  ", CompatStd.CompareMethod.Text) > 0
                    SearchString = Replace(SearchString, "  ", " ")
                Loop
                SearchString = Trim(SearchString)

                If IsNotISBN Then
                    Dim StringArray As String() = Split(SearchString, " ")
                    For i As Integer = 0 To StringArray.Length - 1
                        ' Words of three characters or fewer are blanked, such as "the" or "Vol".
                        ' A word with any digit 0 to 9 is then blanked too, so "1999" and "2nd"
                        ' are dropped.
                        If Len(StringArray(i)) <= 3 Then StringArray(i) = ""
                        If StringArray(i) <> "" Then
                            For j As Integer = 0 To 9
                                If InStr(StringArray(i), CStr(j), CompatStd.CompareMethod.Text) > 0 Then
                                    StringArray(i) = ""
                                    Exit For
                                End If
                            Next
                        End If
                    Next
                    ' Blanked words leave empty slots, so Join gives runs of spaces. For example,
                    ' "Great Gatsby 1925" becomes "Great Gatsby " before the collapse below.
                    SearchString = Join(StringArray, " ")
                End If
                Do While InStr(SearchString, "  ", CompatStd.CompareMethod.Text) > 0
                    SearchString = Replace(SearchString, "  ", " ")
                Loop
                ' Only spaces are encoded, and every other character goes into the URL unchanged.
                SearchString = Replace(SearchString, " ", "%20")

                cWWW.WebSiteVisit("https://www.amazon.com/gp/search?ie=UTF8&keywords=" + SearchString + "&tag=" _
                + AssociatesID + "&index=books&linkCode=ur2&camp=1789&creative=9325")
            Catch ex As Exception
                cLog.AddAction(ex, MethodBase.GetCurrentMethod())
            End Try
        End Sub
    End Class

End Namespace
