Imports System.Drawing
Imports LibLorbeto.RTFConversion
Imports LibLorbeto.cColours

Public Class RTFTests
    ' RTF as a word processor writes it: "{\colortbl;", \'hh escapes and \uN? with a surrogate pair.
    Private Const WordProcessorRtf As String = "{\rtf1\ansi\ansicpg1252\deff0{\fonttbl{\f0\fnil\fcharset0 Caf\'e9 Sans;}}" &
        "{\colortbl;\red0\green0\blue0;\red255\green255\blue0;}" & vbCrLf &
        "\pard\qc\b Bold\b0  caf\'e9 \ul under\ul0  \i it\i0\par" & vbCrLf &
        "\pard \highlight2 hi\highlight0  smile \u-10179?\u-8704? end\tab x\par" & vbCrLf & "\pard\qc last}"

    <Fact>
    Public Sub RtfToMarkupAndPlainText()
        Dim smile = Char.ConvertFromUtf32(&H1F600)
        Assert.Equal("[c][b]Bold[/b] café [u]under[/u] [i]it[/i][/c]" & vbLf & "[h1]hi[/h1] smile " & smile & " end" & vbTab & "x" & vbLf & "[c]last[/c]",
                     cRTF.RtfToPlainText(WordProcessorRtf, True))
        ' Without markup the same text comes out with every formatting tag dropped and the same
        ' line breaks.
        Assert.Equal("Bold café under it" & vbLf & "hi smile " & smile & " end" & vbTab & "x" & vbLf & "last", cRTF.RtfToPlainText(WordProcessorRtf, False))
        ' RtfToMarkup.Convert and StripRichTextFormatNew end each paragraph, the last one
        ' included, with Environment.NewLine instead of vbLf.
        Dim expected = "[c][b]Bold[/b] café [u]under[/u] [i]it[/i][/c]" & Environment.NewLine & "[h1]hi[/h1] smile " & smile & " end" & vbTab & "x" & Environment.NewLine & "[c]last[/c]" & Environment.NewLine
        Assert.Equal(expected, New RtfToMarkup().Convert(WordProcessorRtf))
        Assert.Equal(expected, modStripRTFNew.StripRichTextFormatNew(WordProcessorRtf, True))
        ' Mac Roman (charset 77) decodes through code page 10000.
        Assert.Equal("é", cRTF.RtfToPlainText("{\rtf1{\fonttbl{\f0\fcharset77 Mac;}}\f0 \'8e}", False))
        ' A Shift-JIS half-width katakana is one byte, and \u gives a Unicode character in that font too.
        Assert.Equal(ChrW(&HFF71) & ChrW(&H3042) & ChrW(&H3042), cRTF.RtfToPlainText("{\rtf1{\fonttbl{\f0\fcharset128 Gothic;}}\f0 \'b1\'82\'a0\u12354?}", False))
        ' Paragraphs and formatting in an ignored group such as a header write nothing.
        Assert.Equal("AB", cRTF.RtfToPlainText("{\rtf1 A{\header \qc\b Head\par}B}", True))
        ' \~ is a non-breaking space (character 160), \_ a non-breaking hyphen written as a plain
        ' "-", and a backslash before a line feed ends a paragraph just as \par does.
        Assert.Equal("a" & ChrW(160) & "b-c" & Environment.NewLine & "d" & Environment.NewLine, New RtfToMarkup().Convert("{\rtf1 a\~b\_c\" & vbLf & "d}"))
    End Sub

    <Fact>
    Public Sub MarkupToRtfAndBack()
        Dim highlights = {Color.Yellow, Color.LightGreen, Color.Turquoise}
        Dim markup = "[c][b]Title[/b][/c]" & vbCrLf & "[h3]x[/h3] and [u]b[/u]"
        ' A size of 12 points becomes \fs24 because RTF gives font sizes in half-points.
        Dim rtf = New clsMarkupToRtf().Convert(markup, "Arial", 12, highlights)
        Assert.StartsWith("{\rtf1", rtf)
        Assert.Contains("\fs24", rtf)
        ' The round trip returns the markup unchanged apart from CRLF coming back as LF.
        Assert.Equal(markup.Replace(vbCrLf, vbLf), cRTF.RtfToPlainText(rtf, True))
        ' Line breaks become \par and braces are escaped as \{ and \}; the digits 2024 stay text
        ' because the space after \rtf1 ends that control word.
        Assert.Equal("{\rtf1 2024 was\par a \{year\}}", modRTFSubs.PlainTextToRTF(cRTF, "2024 was" & vbCrLf & "a {year}"))
        Assert.Equal("2024 was" & vbLf & "a {year}", cRTF.RtfToPlainText(modRTFSubs.PlainTextToRTF(cRTF, "2024 was" & vbCrLf & "a {year}"), False))
        Assert.Equal("{\rtf1 caf\u0233? \u20013?}", modConvertUnicode.EncodeUnicode(cRTF, "{\rtf1 caf" & ChrW(233) & " " & ChrW(&H4E2D) & "}"))
        ' The paragraph's \fi0 first-line indent is expected to come out as \fi80.
        Assert.Contains("\fi80", modRTFSubs.ReformatRTFParaF(cRTF, "{\rtf1\pard\fi0\li0\sa0 text\par}"))
    End Sub

    <Fact>
    Public Sub ColoursInsideRtf()
        Dim rtf = "{\rtf1{\fonttbl{\f0 Arial;}}{\colortbl;\red0\green0\blue0;}\pard a cat par\par}"
        ' Black is index 1 because index 0 is the empty auto entry that "{\colortbl;" opens with.
        Assert.Equal(1, modColourTable.GetColourIndex(cRTF, rtf, Color.Black))
        Assert.Equal(Color.FromArgb(0, 0, 0).ToArgb, modColourTable.GetColour(cRTF, rtf, 1).ToArgb)
        Dim words As New clsCollection(Of String)
        words.Add("par")
        words.Add("cat")
        words.Add("Arial")
        Dim marked = modMarkWords.MarkWords(cRTF, rtf, words, Color.Red)
        ' Red is appended as colour 2 and only whole words in the text are wrapped in \cf2...\cf0:
        ' "par" inside the control word \par and "Arial" in the font table are left alone. The two
        ' spaces after the first \cf0 are the control word's delimiter plus the original space.
        Assert.Equal("{\rtf1{\fonttbl{\f0 Arial;}}{\colortbl;\red0\green0\blue0;\red255\green0\blue0;}\pard a \cf2 cat\cf0  \cf2 par\cf0 \par}", marked)
        ' The count covers the two real entries, not the empty auto one.
        Assert.Equal(2, modColourTable.ColoursInRTF(cRTF, marked))
        ' Resetting red turns each \cf2 in the body into \cf0; only the body is checked.
        Assert.EndsWith("\pard a \cf0 cat\cf0  \cf0 par\cf0 \par}", modResetColours.ResetSpecificTextColour(cRTF, marked, Color.Red))
        ' Resetting every colour removes the \cf codes along with their delimiting spaces, while
        ' the colour table itself is kept.
        Assert.Equal("{\rtf1{\colortbl;\red255\green0\blue0;}redx}", modResetColours.ResetAllTextColours(cRTF, "{\rtf1{\colortbl;\red255\green0\blue0;}\cf1 red\cf0 x}", Color.Black))
        ' A sentence opened by [s] and left open is closed with [/s] just before the \par that
        ' ends its paragraph.
        Assert.Equal("{\rtf1 [s]open[/s]\par}", modMarkSentences.MarkAllSentencesNEW(cRTF, "[s]", "[/s]", "{\rtf1 [s]open\par}"))
    End Sub

    <Fact>
    Public Sub MarkupAndHtml()
        Dim mh As New clsMarkupToHTML
        ' [c] gives the 'centered' class, a plain paragraph the 'Para' class, and "--" an em dash;
        ' the Replace chain turns LF into CRLF and then collapses a doubled CR, so the output
        ' compares equal whether it uses LF or CRLF.
        Assert.Equal("<p class='centered'>Centre</p>" & vbCrLf & "<p class='Para'><b>bold</b> and <i>it</i>—</p>", mh.Convert("[c]Centre[/c]" & vbCrLf & "[b]bold[/b] and [i]it[/i]--").Replace(vbLf, vbCrLf).Replace(vbCr & vbCr, vbCr))
        Assert.Equal("bold  text", mh.CleanToPlainText("[b]bold[/b] /* note */ text"))
        ' Even the unpaired [h2] is stripped.
        Assert.Equal("x", mh.StripMarkupFormatting("[b]x[/b][h2]"))
        ' text-align:center becomes [c], paragraphs are joined by CRLF, and &amp; is decoded.
        Assert.Equal("[c]Hi [b]there[/b][/c]" & vbCrLf & "Next & more", modMarkupRoutines.HTMLToMarkupNew("<html><body><p style=""text-align:center"">Hi <b>there</b></p><p>Next &amp; more</p></body></html>"))
        ' A line break inside a paragraph becomes a space, and the CRLF between the two paragraphs
        ' is not doubled.
        Assert.Equal("1 < 2 and" & vbCrLf & "3 > 2", modMarkupRoutines.HTMLToMarkupNew("<p>1 &lt; 2" & vbCrLf & "and</p>" & vbCrLf & "<p>3 &gt; 2</p>"))
        Dim h As New LibLorbeto.clsHTML
        Assert.Equal("<p>x</p>", h.ExtractHTMLBody("<html><head><title>t</title></head><body><p>x</p></body></html>"))
        ' Neither </p> nor <br> adds a separator, so "b" and "c" run together.
        Assert.Equal("a & bc", h.HTMLToPlainTextF("<p>a &amp; b</p><br>c"))
        ' &#8217; comes out as a plain apostrophe, not the curly quote its number names.
        Assert.Equal("A'", h.HTMLConstToCharF("&#65;&#8217;"))
        ' Named and numbered entities give the characters themselves; a non-numeric one is dropped.
        Assert.Equal(ChrW(&H2022) & " " & ChrW(&H2022) & " " & ChrW(&H20AC) & "5 a-b ab", h.HTMLConstToCharF("&bull; &#8226; &#8364;5 a&#8211;b a&#x41;b"))
        ' Each byte gives the character with the same code, so 235 becomes ë.
        Assert.Equal("Zo" & ChrW(235) & "!", h.ByteArrayToStringNew({90, 111, 235, 33}))
    End Sub

    <Fact>
    Public Sub PaletteAndTints()
        ' Grey100 is black and Grey0 white.
        Assert.Equal(Color.FromArgb(0, 0, 0).ToArgb, modColours.Grey100.ToArgb)
        Assert.Equal(Color.FromArgb(255, 255, 255).ToArgb, modColours.Grey0.ToArgb)
        ' For a channel of 100, lightening by 20 gives 120 and darkening by 20 gives 80.
        Assert.Equal(Color.FromArgb(120, 120, 120).ToArgb, modColours.Lighten(Color.FromArgb(100, 100, 100), 20).ToArgb)
        Assert.Equal(Color.FromArgb(80, 80, 80).ToArgb, modColours.Darken(Color.FromArgb(100, 100, 100), 20).ToArgb)
    End Sub
End Class
