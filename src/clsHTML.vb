' Wraps System.Web.HttpUtility for entity and URL coding and adds string-level HTML handling:
' taking out the body, converting line breaks to and from break tags, resolving numeric character
' references, and turning a page into plain text. HTMLToPlainTextF chains the other helpers in a
' fixed order: cut the head, turn break tags into line ends, decode entities, then strip style
' blocks and tags through cText.StripBetweenTagsF. Strings also convert to and from byte arrays at
' one byte per character. Several methods catch exceptions, log them through cLog and return a
' fallback value.
Imports System.Text
Imports LibLorbeto.Compat
Imports LibLorbeto.Compat.CompatStd
Imports LibLorbeto.Globals

Namespace LibLorbeto
Public Class clsHTML
    Public Function HtmlDecode(StringToDecode As String) As String
        Return System.Web.HttpUtility.HtmlDecode(StringToDecode)
    End Function
    Public Function HtmlEncode(StringToEncode As String) As String
        Return System.Web.HttpUtility.HtmlEncode(StringToEncode)
    End Function
    Public Function UrlDecode(StringToDecode As String) As String
        Return System.Web.HttpUtility.UrlDecode(StringToDecode)
    End Function
    Public Function UrlEncode(StringToEncode As String) As String
        Return System.Web.HttpUtility.UrlEncode(StringToEncode)
    End Function
    ''' <summary>
    ''' Returns the text between the end of the opening body tag and the closing body tag, matched
    ''' case-insensitively. With no body tag, or no '&gt;' after it, the whole input comes back, and
    ''' with no closing tag everything after the opening tag. E.g. "&lt;body
    ''' class=x&gt;Hi&lt;/body&gt;": '&gt;' is at 14, StartAt is 15, EndPoint is 17, so Mid(15, 2)
    ''' gives "Hi".
    ''' </summary>
    Public Function ExtractHTMLBody(HTML As String) As String
        Dim StartPoint As Integer
        Dim StartAt As Integer
        Dim EndPoint As Integer
        StartPoint = Instr(HTML, "<body", CompareMethod.Text)
        If StartPoint = 0 Then
            ExtractHTMLBody = HTML
            Exit Function
        End If
        StartAt = Instr(StartPoint, HTML, ">", CompareMethod.Text)
        If StartAt = 0 Then
            ExtractHTMLBody = HTML
            Exit Function
        End If
        StartAt = StartAt + 1
        EndPoint = Instr(StartAt, HTML, "</body>", CompareMethod.Text)
        If EndPoint = 0 Then
            ExtractHTMLBody = Mid(HTML, StartAt)
            Exit Function
        End If
        ExtractHTMLBody = Mid(HTML, StartAt, EndPoint - StartAt)
    End Function
    ''' <summary>
    ''' Whitespace-only input returns an empty string. A few named entities are replaced first, and
    ''' if no "&amp;#" is left the string returns early. Otherwise common numeric references for
    ''' dashes, quotes, ellipsis and primes are mapped to plain characters before the general loop.
    ''' </summary>
    Public Function HTMLConstToCharF(StringToStrip As String) As String
        Dim intPoint As Integer
        If Trim(StringToStrip) = "" Then
            HTMLConstToCharF = ""
            Exit Function
        End If
        StringToStrip = Replace(StringToStrip, "&hellip;", "...", 1, -1, CompareMethod.Text)
        StringToStrip = Replace(StringToStrip, "&bull;", ChrW(&H2022), 1, -1, CompareMethod.Text)
        StringToStrip = Replace(StringToStrip, "&prime;", "'", 1, -1, CompareMethod.Text)
        StringToStrip = Replace(StringToStrip, "&Prime;", ascii_DblQuote, 1, -1, CompareMethod.Text)
        If Instr(StringToStrip, "&#", CompareMethod.Text) = 0 Then
            HTMLConstToCharF = StringToStrip
            Exit Function
        End If
        StringToStrip = Replace(StringToStrip, "&#8211;", "-", 1, -1, CompareMethod.Text)
        StringToStrip = Replace(StringToStrip, "&#8212;", "-", 1, -1, CompareMethod.Text)
        StringToStrip = Replace(StringToStrip, "&#8216;", "'", 1, -1, CompareMethod.Text)
        StringToStrip = Replace(StringToStrip, "&#8217;", "'", 1, -1, CompareMethod.Text)
        StringToStrip = Replace(StringToStrip, "&#8220;", ascii_DblQuote, 1, -1, CompareMethod.Text)
        StringToStrip = Replace(StringToStrip, "&#8221;", ascii_DblQuote, 1, -1, CompareMethod.Text)
        StringToStrip = Replace(StringToStrip, "&#8230;", "...", 1, -1, CompareMethod.Text)
        StringToStrip = Replace(StringToStrip, "&#8242;", "'", 1, -1, CompareMethod.Text)
        StringToStrip = Replace(StringToStrip, "&#8243;", ascii_DblQuote, 1, -1, CompareMethod.Text)
        StringToStrip = Replace(StringToStrip, "&#8364;", ChrW(&H20AC), 1, -1, CompareMethod.Text)
        StringToStrip = Replace(StringToStrip, "&#8226;", ChrW(&H2022), 1, -1, CompareMethod.Text)
        ' Each remaining "&#...;" is resolved by the leading decimal value Val finds. 1 through
        ' 254 becomes Chr of that code, and anything else is removed, including hex forms such as
        ' "&#x41;" whose Val is 0. All copies of that exact reference are replaced at once, and
        ' the loop ends when a "&#" has no later semicolon.
        intPoint = Instr(StringToStrip, "&#", CompareMethod.Text)
        Do While intPoint > 0
            Dim strChar As String
            Dim endPoint As Integer
            endPoint = Instr(intPoint, StringToStrip, ";", CompareMethod.Text)
            If endPoint > 0 Then
                strChar = Mid(StringToStrip, intPoint + 2, endPoint - intPoint - 2)
                If Val(strChar) > 0.0 And Val(strChar) < 255.0 Then
                    StringToStrip = Replace(StringToStrip, "&#" + strChar + ";", Chr(CInt(Val(strChar))))
                Else
                    StringToStrip = Replace(StringToStrip, "&#" + strChar + ";", "")
                End If
                intPoint = Instr(StringToStrip, "&#", CompareMethod.Text)
            Else
                intPoint = 0
            End If
        Loop
        HTMLConstToCharF = StringToStrip
    End Function
    ''' <summary>
    ''' CRLF pairs are folded to CR before lone LFs are, so each line break of any style gives
    ''' exactly one "&lt;br /&gt;" plus CRLF, e.g. "a" CRLF "b" becomes "a&lt;br /&gt;" CRLF "b".
    ''' </summary>
    Public Function ReplaceCRLFWithBR(ByVal StringToAlter As String) As String
        Try
            StringToAlter = CompatStd.Replace(StringToAlter, vbCrLf, vbCr)
            StringToAlter = CompatStd.Replace(StringToAlter, vbLf, vbCr)
            StringToAlter = CompatStd.Replace(StringToAlter, vbCr, "<br />" & vbCrLf)
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
        Return StringToAlter
    End Function
    Public Function ReplaceBRWithCRLF(ByVal StringToAlter As String) As String
        Try
            StringToAlter = CompatStd.Replace(StringToAlter, "<br />", vbCrLf)
            StringToAlter = CompatStd.Replace(StringToAlter, "<br>", vbCrLf)
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
        Return StringToAlter
    End Function
    Public Function ReplaceClosePWithCRLF(ByVal StringToAlter As String) As String
        Try
            StringToAlter = CompatStd.Replace(StringToAlter, "</p>", vbCrLf)
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
        Return StringToAlter
    End Function
    ''' <summary>
    ''' Nothing yields an empty string instead of being passed to HtmlEncode, so callers can
    ''' concatenate the result directly.
    ''' </summary>
    Public Function TextToHtmlConst(text As String) As String
        If text Is Nothing Then
            Return String.Empty ' Eg AddressLine2 can be null
        Else
            Return System.Web.HttpUtility.HtmlEncode(text)
        End If
    End Function
    ''' <summary>
    ''' Break tags become line ends before StripHTMLF, which would otherwise delete them. Entities
    ''' are decoded before tags are stripped, so encoded angle brackets that decode to tag-like text
    ''' are stripped too. On an exception the partly converted string is returned.
    ''' </summary>
    Public Function HTMLToPlainTextF(ByVal StringToConvert As String) As String
        If Trim(StringToConvert) = "" Then HTMLToPlainTextF = "" : Exit Function
        Try
            StringToConvert = TrimHeadTagsF(StringToConvert)
            StringToConvert = ConvertBRF(StringToConvert)
            StringToConvert = HTMLToCharF(StringToConvert)
            StringToConvert = cHTML.HTMLConstToCharF(StringToConvert)
            StringToConvert = StripHTMLF(StringToConvert)

            ' Each pair of bare CRs or bare LFs becomes one CRLF. A CRLF followed by another CRLF
            ' contains neither pair and stays as it is.
            StringToConvert = Replace(StringToConvert, vbCr & vbCr, vbCrLf)
            StringToConvert = Replace(StringToConvert, vbLf & vbLf, vbCrLf)
            HTMLToPlainTextF = StringToConvert
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
            HTMLToPlainTextF = StringToConvert
        End Try
    End Function
    ''' <summary>
    ''' Only the self-closed "&lt;br /&gt;" form is matched, case-insensitively. A bare "&lt;br&gt;"
    ''' is left for StripHTMLF, which removes it without a line end.
    ''' </summary>
    Public Function ConvertBRF(ByVal LoadedString As String) As String
        LoadedString = Replace(LoadedString, "<br />", vbCrLf, 1, -1, CompareMethod.Text)
        ConvertBRF = LoadedString
    End Function
    Public Function StripStyleSectionsF(ByVal StringToAlter As String) As String
        StripStyleSectionsF = cText.StripBetweenTagsF(StringToAlter, "<style", "</style>")
    End Function
    Public Function StripScriptsF(ByVal StringToAlter As String) As String
        StripScriptsF = cText.StripBetweenTagsF(StringToAlter, "<script", "</script>")
    End Function
    Public Function StripBetweenTagsF(ByVal StringToAlter As String, ByVal TagText As String) As String
        StripBetweenTagsF = cText.StripBetweenTagsF(StringToAlter, cXML.CreateOpenTag(TagText), cXML.CreateCloseTag(TagText))
    End Function
    Public Function StripBetweenTagsF(ByVal StringToAlter As String, ByVal StartTag As String, ByVal EndTag As String) As String
        StripBetweenTagsF = cText.StripBetweenTagsF(StringToAlter, StartTag, EndTag)
    End Function
    Public Function StripHeadF(ByVal stringtoalter As String) As String
        StripHeadF = cText.StripBetweenTagsF(stringtoalter, "<head", "</head>")
    End Function
    ''' <summary>
    ''' Style blocks go first because their CSS text sits between tags rather than inside them, and
    ''' it would otherwise remain once only the "&lt;" to "&gt;" spans are removed.
    ''' </summary>
    Public Function StripHTMLF(ByVal StringToAlter As String) As String
        StringToAlter = StripStyleSectionsF(StringToAlter)
        Return StripBetweenTagsF(StringToAlter, "<", ">")
    End Function
    Public Function HTMLToCharF(StringToStrip As String) As String
        Return System.Web.HttpUtility.HtmlDecode(StringToStrip)
    End Function
    Public Function CharToHTMLF(StringToStrip As String) As String
        Return System.Web.HttpUtility.HtmlEncode(StringToStrip)
    End Function
    Public Function ConvertHTMLToChar(ByVal StringToStrip As String) As String
        Return System.Web.HttpUtility.HtmlDecode(StringToStrip)
    End Function
    Public Function ConvertCharToHTML(ByVal StringToStrip As String) As String
        Return System.Web.HttpUtility.HtmlEncode(StringToStrip)
    End Function
    Public Function TrimHeadTagsF(ByVal LoadedString As String) As String
        ' This trim is used for safer insertion into the blog editor, as the div tags introduced by the blog editor
        ' close any problems that the possible unclosed head tag can cause.
        ' Not sure whether this trim should be used or not when a body tag encountered, in either case the head tag
        ' should be closed, unfortunately there are occasions where the connection beteen the head and body is broken
        ' Anyway, the problem is that usually for loaded html files, there is an opening head tag with no closing head tag, if the head tags
        ' are trimmed from the text loaded and inserted into the blog editor, then the problems for the blog editor are reduced
        Dim intClosedHeadTagPoint As Integer
        ' Everything up to and including the first closing head tag is cut, and 7 is the length of
        ' "</head>". Without a closing head tag the string returns unchanged, even if it has an
        ' opening one.
        intClosedHeadTagPoint = Instr(1, LoadedString, "</head>", CompareMethod.Text)
        If intClosedHeadTagPoint > 0 Then
            LoadedString = Mid(LoadedString, intClosedHeadTagPoint + 7)
        End If
        TrimHeadTagsF = LoadedString
    End Function
    ''' <summary>
    ''' Decodes with Latin-1, one character per byte, keeping zero bytes and surrounding whitespace,
    ''' unlike ByteArrayToString.
    ''' </summary>
    Public Function ByteArrayToStringNew(ByVal ByteArray() As Byte) As String
        Dim t As String
        t = System.Text.Encoding.Latin1.GetString(ByteArray)
        ByteArrayToStringNew = t
    End Function

    ''' <summary>
    ''' Reads the bytes as a null-terminated buffer, stopping at the first zero byte, and trims the
    ''' result. On failure the empty string set at the start is returned.
    ''' </summary>
    Public Function ByteArrayToString(ByVal ByteArray() As Byte) As String
        ByteArrayToString = ""
        Try
            Dim lngPoint As Integer
            Dim tmpChar As Byte
            Dim strWorking As New StringBuilder
            For lngPoint = 0 To ByteArray.Length - 1
                tmpChar = ByteArray(lngPoint)
                If tmpChar = 0 Then
                    Exit For
                Else
                    strWorking.Append(Chr(tmpChar))
                End If
            Next
            ByteArrayToString = strWorking.ToString.Trim
            Exit Function
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Exit Function
        End Try
    End Function
    ''' <summary>
    ''' Nothing or an empty string returns Nothing rather than an empty array. Each character's Asc
    ''' code becomes one byte. A code outside 0 to 255 makes CByte throw, which is logged, and the
    ''' result stays Nothing.
    ''' </summary>
    Public Function StringToByteArray(ByVal strText As String) As Byte()
        StringToByteArray = Nothing
        If strText Is Nothing Then Exit Function
        If strText.Length = 0 Then Exit Function
        Try
            Dim arrData(strText.Length - 1) As Byte
            Dim i As Integer
            For i = 0 To strText.Length - 1
                arrData(i) = CByte(Asc(strText.Chars(i)))
            Next
            StringToByteArray = arrData
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Function
End Class
End Namespace
