' Converts HTML text into the ybook1 text format, where bold, italic, underline, centering and
' page breaks become single control characters. HtmlToYBOOK1Text first runs the cHTML cleanups for
' head tags, line breaks and character entities. ConvertToyBook1Formatting then maps the
' formatting tags, and only after that does StripHTMLF remove the remaining markup, so tags are
' translated before they can be stripped.
Imports System.Reflection
Imports LibLorbeto.Compat
Imports LibLorbeto.Compat.CompatStd
Imports LibLorbeto.Globals

Namespace LibLorbeto
    Public Class clsyBook

        ''' <summary>
        ''' Works in place through ByRef. On an exception the string keeps whatever stage it had
        ''' reached, and the error is logged.
        ''' </summary>
        Public Sub HtmlToYBOOK1Text(ByRef StringToConvert As String)
            'Function to convert the HTML string to ybook1 formatted text
            If Trim(StringToConvert) = "" Then
                Exit Sub
            End If
            Try
                StringToConvert = cHTML.TrimHeadTagsF(StringToConvert)
                StringToConvert = cHTML.ConvertBRF(StringToConvert)
                StringToConvert = cHTML.HTMLToCharF(StringToConvert)
                StringToConvert = cHTML.HTMLConstToCharF(StringToConvert)
                StringToConvert = ConvertToyBook1Formatting(StringToConvert)
                StringToConvert = cHTML.StripHTMLF(StringToConvert)
                ' Each pair of bare CRs or bare LFs collapses into one CRLF, so "a" & vbLf & vbLf
                ' & "b" becomes "a" & vbCrLf & "b". The pass runs once, so longer runs leave
                ' remnants.
                StringToConvert = Replace(StringToConvert, vbCr & vbCr, vbCrLf)
                StringToConvert = Replace(StringToConvert, vbLf & vbLf, vbCrLf)
            Catch ex As Exception
                cLog.AddAction(ex, MethodBase.GetCurrentMethod())
            End Try
        End Sub

        Public Function ConvertToyBook1Formatting(ByVal LoadedString As String) As String
            If Trim(LoadedString) = "" Then
                ConvertToyBook1Formatting = ""
                Exit Function
            End If
            ' Text with no "<" is returned untouched, so a [pb] marker is not converted unless
            ' some tag is present.
            If InStr(LoadedString, "<", CompatStd.CompareMethod.Text) = 0 Then
                ConvertToyBook1Formatting = LoadedString
                Exit Function
            End If

            ' Page breaks get a CRLF in front here and become Chr(134) further down. This Replace
            ' ignores case but the later one does not, so "[PB]" gains only the line break and
            ' keeps its text.
            LoadedString = Replace(LoadedString, "[pb]", vbCrLf & "[pb]", 1, -1, CompatStd.CompareMethod.Text)
            ' Try for Ybook1 html formatting 3/99
            LoadedString = Replace(LoadedString, "<b>", Chr(128), 1, -1, CompatStd.CompareMethod.Text)
            LoadedString = Replace(LoadedString, "</b>", Chr(129), 1, -1, CompatStd.CompareMethod.Text)
            LoadedString = Replace(LoadedString, "<i>", Chr(130), 1, -1, CompatStd.CompareMethod.Text)
            LoadedString = Replace(LoadedString, "</i>", Chr(131), 1, -1, CompatStd.CompareMethod.Text)
            LoadedString = Replace(LoadedString, "<u>", Chr(135), 1, -1, CompatStd.CompareMethod.Text)
            LoadedString = Replace(LoadedString, "</u>", Chr(136), 1, -1, CompatStd.CompareMethod.Text)

            ' Paragraph tags match only with one LF before and two after, and other <P> forms are
            ' left for StripHTMLF. Each break becomes the literal two-character text \n, not a
            ' newline.
            LoadedString = Replace(LoadedString, vbLf & "<P>" & vbLf & vbLf, " \n ", 1, -1, CompatStd.CompareMethod.Text)
            LoadedString = Replace(LoadedString, vbLf & "</P>" & vbLf & vbLf, " \n ", 1, -1, CompatStd.CompareMethod.Text)
            LoadedString = Replace(LoadedString, "<BR>", " \n ", 1, -1, CompatStd.CompareMethod.Text)
            LoadedString = Replace(LoadedString, "</BR>", " \n ", 1, -1, CompatStd.CompareMethod.Text)
            LoadedString = Replace(LoadedString, "<BR />", " \n ", 1, -1, CompatStd.CompareMethod.Text)
            LoadedString = Replace(LoadedString, "</ BR>", " \n ", 1, -1, CompatStd.CompareMethod.Text)
            LoadedString = Replace(LoadedString, "[pb]", Chr(134))

            LoadedString = Replace(LoadedString, "<P ALIGN=""CENTER"">", Chr(132), 1, -1, CompatStd.CompareMethod.Text)
            LoadedString = Replace(LoadedString, "<P ALIGN='CENTER'>", Chr(132), 1, -1, CompatStd.CompareMethod.Text)
            LoadedString = Replace(LoadedString, "<P ALIGN=CENTER>", Chr(132), 1, -1, CompatStd.CompareMethod.Text)
            ' The forms without a closing ">" follow the complete ones, so complete tags are
            ' matched whole first. For a tag like <P ALIGN=CENTER STYLE=x>, the rest of the tag
            ' text stays behind.
            LoadedString = Replace(LoadedString, "<P ALIGN=""CENTER"" ", Chr(132), 1, -1, CompatStd.CompareMethod.Text)
            LoadedString = Replace(LoadedString, "<P ALIGN=CENTER", Chr(132), 1, -1, CompatStd.CompareMethod.Text)
            ' A title becomes a centered bold run: Chr(132) then Chr(128), closed by Chr(129) as
            ' for </b>.
            LoadedString = Replace(LoadedString, "<title>", Chr(132) & Chr(128), 1, -1, CompatStd.CompareMethod.Text)
            LoadedString = Replace(LoadedString, "</title>", Chr(129), 1, -1, CompatStd.CompareMethod.Text)
            LoadedString = Replace(LoadedString, "<c>", Chr(132), 1, -1, CompatStd.CompareMethod.Text)
            LoadedString = Replace(LoadedString, "<center>", Chr(132), 1, -1, CompatStd.CompareMethod.Text)
            ' Every LF is tripled, so "a" & vbLf & "b" gets three LFs. The LF-pair replace in
            ' HtmlToYBOOK1Text then turns those into CR, LF, LF.
            LoadedString = Replace(LoadedString, Chr(10), Chr(10) & Chr(10) & Chr(10), 1, -1, CompatStd.CompareMethod.Text)

            Return LoadedString
        End Function

    End Class

End Namespace
