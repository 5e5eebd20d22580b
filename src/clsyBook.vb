' Converts HTML to yBook text, where bold, italics, underline, centring and page breaks are single
' characters given by the YB1 constants. HtmlToYBOOK1Text runs the shared cHTML helpers and swaps
' the formatting tags for those characters through ConvertToyBook1Formatting. Only then does it
' strip the remaining tags, so the formatting survives the strip.
Imports LibLorbeto.Compat
Imports LibLorbeto.Compat.CompatStd
Imports LibLorbeto.Globals

Namespace LibLorbeto
Public Class clsyBook
    ''' <summary>
    ''' Works in place on the caller's ByRef string, and whitespace-only input is left unchanged. An
    ''' exception leaves the string holding the result of the last finished step.
    ''' </summary>
    Public Sub HtmlToYBOOK1Text(ByRef StringToConvert As String)
        If Trim(StringToConvert) = "" Then Exit Sub
        Try
            StringToConvert = cHTML.TrimHeadTagsF(StringToConvert)
            StringToConvert = cHTML.ConvertBRF(StringToConvert)
            StringToConvert = cHTML.HTMLToCharF(StringToConvert)
            StringToConvert = cHTML.HTMLConstToCharF(StringToConvert)
            StringToConvert = ConvertToyBook1Formatting(StringToConvert)

            StringToConvert = cHTML.StripHTMLF(StringToConvert)

            StringToConvert = Replace(StringToConvert, vbCr & vbCr, vbCrLf)
            StringToConvert = Replace(StringToConvert, vbLf & vbLf, vbCrLf)
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Sub
    ''' <summary>
    ''' Text without any "&lt;" is returned untouched, so a "[pb]" marker in tagless text is not
    ''' converted either.
    ''' </summary>
    Public Function ConvertToyBook1Formatting(ByVal LoadedString As String) As String
        If Trim(LoadedString) = "" Then
            ConvertToyBook1Formatting = ""
            Exit Function
        ElseIf Instr(LoadedString, "<", CompareMethod.Text) = 0 Then
            ConvertToyBook1Formatting = LoadedString
            Exit Function
        End If

        ' This procedure converts original source formatting to the character byte codes for yBook

        LoadedString = Replace(LoadedString, "[pb]", vbCrLf & "[pb]", 1, -1, CompareMethod.Text)
        LoadedString = Replace(LoadedString, "<b>", Chr(YB1BoldOn), 1, -1, CompareMethod.Text)
        LoadedString = Replace(LoadedString, "</b>", Chr(YB1BoldOff), 1, -1, CompareMethod.Text)
        LoadedString = Replace(LoadedString, "<i>", Chr(YB1ItalicsOn), 1, -1, CompareMethod.Text)
        LoadedString = Replace(LoadedString, "</i>", Chr(YB1ItalicsOff), 1, -1, CompareMethod.Text)
        LoadedString = Replace(LoadedString, "<u>", Chr(YB1UnderlineOn), 1, -1, CompareMethod.Text)
        LoadedString = Replace(LoadedString, "</u>", Chr(YB1UnderlineOff), 1, -1, CompareMethod.Text)


        ' Paragraph tags are replaced only when framed by line feeds exactly as shown. Four
        ' spellings of break tag become a line feed padded with spaces. When called from
        ' HtmlToYBOOK1Text, "<br />" has already become CRLF through ConvertBRF.
        LoadedString = Replace(LoadedString, vbLf & "<P>" & vbLf & vbLf, " " & vbLf & " ", 1, -1, CompareMethod.Text)
        LoadedString = Replace(LoadedString, vbLf & "</P>" & vbLf & vbLf, " " & vbLf & " ", 1, -1, CompareMethod.Text)
        LoadedString = Replace(LoadedString, "<BR>", " " & vbLf & " ", 1, -1, CompareMethod.Text)
        LoadedString = Replace(LoadedString, "</BR>", " " & vbLf & " ", 1, -1, CompareMethod.Text)
        LoadedString = Replace(LoadedString, "<BR />", " " & vbLf & " ", 1, -1, CompareMethod.Text)
        LoadedString = Replace(LoadedString, "</ BR>", " " & vbLf & " ", 1, -1, CompareMethod.Text)
        ' Uses the default binary comparison, so only lowercase "[pb]" becomes the page character,
        ' placed after the CRLF inserted before it earlier.
        LoadedString = Replace(LoadedString, "[pb]", Chr(YB1NewPage))
        ' The complete centred paragraph tags are tried before the shorter prefixes below, so a
        ' whole tag is consumed where possible. The prefix forms leave the rest of the tag in
        ' place.
        LoadedString = Replace(LoadedString, "<P ALIGN=""CENTER"">", Chr(YB1Centered), 1, -1, CompareMethod.Text)
        LoadedString = Replace(LoadedString, "<P ALIGN='CENTER'>", Chr(YB1Centered), 1, -1, CompareMethod.Text)
        LoadedString = Replace(LoadedString, "<P ALIGN=CENTER>", Chr(YB1Centered), 1, -1, CompareMethod.Text)
        LoadedString = Replace(LoadedString, "<P ALIGN=""CENTER"" ", Chr(YB1Centered), 1, -1, CompareMethod.Text)
        LoadedString = Replace(LoadedString, "<P ALIGN=CENTER", Chr(YB1Centered), 1, -1, CompareMethod.Text)
        LoadedString = Replace(LoadedString, "<title>", Chr(YB1Centered) & Chr(YB1BoldOn), 1, -1, CompareMethod.Text)
        LoadedString = Replace(LoadedString, "</title>", Chr(YB1BoldOff), 1, -1, CompareMethod.Text)
        LoadedString = Replace(LoadedString, "<c>", Chr(YB1Centered), 1, -1, CompareMethod.Text)
        LoadedString = Replace(LoadedString, "<center>", Chr(YB1Centered), 1, -1, CompareMethod.Text)

        ' Every line feed, including the one inside CRLF, becomes three, e.g. "a" CRLF "b" turns
        ' into "a", CR, three LFs, "b".
        LoadedString = Replace(LoadedString, vbLf, vbLf & vbLf & vbLf, 1, -1, CompareMethod.Text)

        ConvertToyBook1Formatting = LoadedString
    End Function
End Class


End Namespace
