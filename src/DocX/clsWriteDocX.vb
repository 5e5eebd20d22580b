' Converts a small bracket-tag markup into a Word .docx file through the Open XML SDK. WriteMarkup
' creates the package and adds a styles part with two paragraph styles. It then scans the markup
' one character at a time, collecting plain text in a buffer. Each recognised tag or line feed
' flushes that buffer into the current run and then opens a new run, a new paragraph or a page
' break. The small helpers below set run and paragraph properties on the elements WriteMarkup
' creates. The style lookups read the package held in WordDoc, so they depend on WriteMarkup
' having assigned it.
Imports System.Text
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Office
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports LibLorbeto.Compat

Namespace LibLorbeto.DocX
Public Class clsWriteDocX
	Private Enum Formatting
		plain
		bold
		italics
		underline
		strike
		highlight
		alignleft
		alignright
		aligncenter
	End Enum
	''' <summary>
	''' Assigned by WriteMarkup and disposed when its Using block ends; read later by the style
	''' lookup methods.
	''' </summary>
	Private WordDoc As WordprocessingDocument
	Private DocumentFontName As String
	Private DocumentFontSize As Single
	''' <summary>
	''' Template elements for turning formatting on and off. They are cloned on each use because an
	''' Open XML element can belong to only one parent.
	''' </summary>
	Private B_On As New Bold() With {.Val = OnOffValue.FromBoolean(True)}
	Private B_Off As New Bold() With {.Val = OnOffValue.FromBoolean(False)}
	Private I_On As New Italic() With {.Val = OnOffValue.FromBoolean(True)}
	Private I_Off As New Italic() With {.Val = OnOffValue.FromBoolean(False)}
	Private S_On As New Strike() With {.Val = OnOffValue.FromBoolean(True)}
	Private S_Off As New Strike() With {.Val = OnOffValue.FromBoolean(False)}
	Private U_On As New Underline() With {.Val = UnderlineValues.Single}
	Private U_Off As New Underline() With {.Val = UnderlineValues.None}

	Public Function WriteMarkup(ByVal Markup As String, ByVal strDocxFilename As String) As Boolean
		Return WriteMarkup(Markup, strDocxFilename, "Arial", 12)
	End Function
	Public Function WriteMarkup(ByVal Markup As String, ByVal strDocxFilename As String, ByVal Fontname As String, ByVal Fontsize As Single) As Boolean
		' Empty markup returns False before any file is created.
		If (Markup.Length = 0) Then
			Return False
		End If
		DocumentFontName = Fontname
		DocumentFontSize = Fontsize
		Dim SBText As StringBuilder = New StringBuilder()
		Dim X As Int32
		Dim DocB As Body = Nothing
		Dim DocP As Paragraph = Nothing
		Dim DocR As Run = Nothing
		' Base run properties holding the document font and size. NewRun clones them into every
		' run, so each new run starts plain and settings from the previous run are not carried
		' over.
		Dim RPr As RunProperties = New RunProperties(New RunFonts() With {.Ascii = Fontname})
		' Open XML font sizes are in half-points, so 12 becomes "24".
		RPr.FontSize = New FontSize() With {.Val = CStr(Fontsize * 2)}

		Try
			' Turns CRLF into LF so a Windows line break yields one paragraph instead of leaving a
			' stray CR in the text.
			Markup = CompatStd.Replace(Markup, vbCrLf, vbLf)
			WordDoc = WordprocessingDocument.Create(strDocxFilename, WordprocessingDocumentType.Document)
			' Disposing the package at the end of this block is what writes it to disk; any
			' exception lands in the Catch and returns False.
			Using WordDoc

				'Create Docx
				Dim mainPart As MainDocumentPart = WordDoc.AddMainDocumentPart()
				mainPart.Document = New Document()

				'Initialize Document 
				AddAllStyles(WordDoc)
				DocB = mainPart.Document.AppendChild(New Body())
				DocP = NewParagraph(DocB, "scb")
				DocR = NewRun(DocP, RPr)

				'Convert Markup
				Dim strTag As String
				Dim intTag As Int32
				Do
					Select Case Markup.Substring(X, 1)
						Case "["c 'Markup Code or Paragraph Style start? 
							' The tag runs to the first ']' after the '['. That index is always at
							' least X+1, so a result above zero means a closing bracket was found.
							intTag = Markup.IndexOf("]", X)
							If intTag > 0 Then
								strTag = Markup.Substring(X, intTag - X + 1).ToLower
							Else 'use the tag code as literal text
								SBText.Append(Markup.Substring(X, 1))
								X = X + 1
								Continue Do
							End If
							' Unknown bracket text such as "[note]" is kept literally, one
							' character at a time. Only the '[' is consumed here, and the rest is
							' read as ordinary text.
							If Not IsMarkupCode(strTag) Then 'use the tag code as literal text
								SBText.Append(Markup.Substring(X, 1))
								X = X + 1
								Continue Do
							End If
							' Flushes the text gathered so far into the current run, then starts a
							' fresh run for the tag. For "ab[b]cd[/b]e", "ab" goes into the first
							' run, "cd" into a bold run, and "e" into a run whose bold is
							' explicitly off.
							AddText(DocR, SBText.ToString)
							SBText.Clear()
							DocR = NewRun(DocP, RPr)

							Select Case strTag
								Case "[b]" 
									BoldOn(DocR)
								Case "[i]"
									ItalicsOn(DocR)
								Case "[s]" 
									StrikeOn(DocR)
								Case "[u]"
									UnderlineOn(DocR)
								' Alignment tags start a new paragraph. The closing forms all
								' return to left alignment in another new paragraph.
								Case "[c]" ' centered
									DocP = NewParagraph(DocB)
									AlignCenter(DocP)
									DocR = NewRun(DocP, RPr)
								Case "[r]" ' right aligned
									DocP = NewParagraph(DocB)
									AlignRight(DocP)
									DocR = NewRun(DocP, RPr)
								Case "[l]" ' left aligned
									DocP = NewParagraph(DocB)
									AlignLeft(DocP)
									DocR = NewRun(DocP, RPr)
								Case "[/b]" 
									BoldOff(DocR)
								Case "[/i]" 
									ItalicsOff(DocR)
								Case "[/s]" 
									StrikeOff(DocR)
								Case "[/u]" 
									UnderlineOff(DocR)
								Case "[/r]", "[/l]", "[/c]" 
									DocP = NewParagraph(DocB)
									AlignLeft(DocP)
									DocR = NewRun(DocP, RPr)
								Case "[pb]" ' New paragraph with a page break
									AddPageBreak(DocB)
									DocP = NewParagraph(DocB)
									DocR = NewRun(DocP, RPr)
								Case Else
									' Highlight and style tags carry a variable part, so they are
									' matched by prefix here after passing IsMarkupCode.
									If strTag.StartsWith("[h") Then
										HighlightOn(DocR, strTag)
									ElseIf strTag.StartsWith("[/h") Then
										HighlightOff(DocR)
									ElseIf strTag.StartsWith("[style=") Then
										DocP = StyleOn(DocB, strTag)
										DocR = DocP.AppendChild(New Run)
									ElseIf strTag.StartsWith("[/style]") Then
										StyleOff()
									End If
							End Select
							' Skips past the closing ']' so scanning resumes after the tag.
							X = intTag + 1
							Continue Do
						' Every line feed starts a new "scb" paragraph, which also ends any
						' alignment set by a [c], [r] or [l] tag.
						Case vbLf 'New Paragraph, maybe
							AddText(DocR, SBText.ToString)
							SBText.Clear()
							DocP = NewParagraph(DocB, "scb")
							DocR = NewRun(DocP, RPr)
							X = X + 1
						Case Else 'add the text
							SBText.Append(Markup.Substring(X, 1))
							X = X + 1
							Continue Do
					End Select
				Loop While X < Markup.Length
				' Remaining text goes into the current run, with the formatting still in force.
				If SBText.Length > 0 Then
					AddText(DocR, SBText.ToString)
				End If
			End Using
			Return True
		Catch ex As Exception
			Return False
		End Try
	End Function
	''' <summary>
	''' Creates the styles part if the package lacks one, then adds ChapterHeading (double size,
	''' bold, centred) and SceneBody (justified) using the document font.
	''' </summary>
	Private Sub AddAllStyles(ByVal Doc As WordprocessingDocument)
		Dim stylePart As StyleDefinitionsPart = Doc.MainDocumentPart.StyleDefinitionsPart
		If stylePart Is Nothing Then
			stylePart = AddStylesPartToPackage(Doc)
		End If
		AddNewStyle(stylePart, "chh", "ChapterHeading", DocumentFontName, DocumentFontSize * 2, True, False, JustificationValues.Center)
		AddNewStyle(stylePart, "scb", "SceneBody", DocumentFontName, DocumentFontSize, False, False, JustificationValues.Both)
	End Sub
	Private Function AddStylesPartToPackage(ByVal doc As WordprocessingDocument) As StyleDefinitionsPart
		Dim part As StyleDefinitionsPart = doc.MainDocumentPart.AddNewPart(Of StyleDefinitionsPart)()
		Dim root As New Styles()
		' Saving an empty Styles root gives the new part a Styles element that AddNewStyle can
		' append to.
		root.Save(part)
		Return part
	End Function
	''' <summary>
	''' Paragraph properties are prepended so they stay the first child of the paragraph. The align
	''' helpers rely on these properties already existing.
	''' </summary>
	Public Sub ApplyStyleToParagraph(ByVal StyleID As String, ByVal p As Paragraph)
		If p.Elements(Of ParagraphProperties)().Count() = 0 Then
			p.PrependChild(New ParagraphProperties())
		End If
		Dim pPr As ParagraphProperties = p.Elements(Of ParagraphProperties)().First()
		pPr.ParagraphStyleId = New ParagraphStyleId() With {.Val = StyleID}
	End Sub
	Private Sub AddNewStyle(ByVal styleDefinitionsPart As StyleDefinitionsPart, ByVal styleid As String, _
		 ByVal stylename As String, ByVal FontName As String, ByVal FontSize As Single, ByVal BoldFace As Boolean, ByVal Italics As Boolean, _
		 ByVal Alignment As JustificationValues)
		' Builds one custom paragraph style based on "Normal". FontSize is doubled into
		' half-points, so a 12-point chapter heading is 24 points, written as "48".
		Dim paragraphProperties As New ParagraphProperties(New Justification() With {.Val = Alignment})
		Dim styles As Styles = styleDefinitionsPart.Styles
		' Create a new paragraph style and specify some of the properties.
		Dim style As New Style() With {.Type = StyleValues.Paragraph, .StyleId = styleid, .CustomStyle = True}
		Dim styleName1 As New StyleName() With {.Val = stylename}
		Dim basedOn1 As New BasedOn() With {.Val = "Normal"}
		Dim nextParagraphStyle1 As New NextParagraphStyle() With {.Val = "Normal"}
		style.Append(styleName1)
		style.Append(basedOn1)
		style.Append(nextParagraphStyle1)
		style.Append(paragraphProperties)
		Dim styleRunProperties As New StyleRunProperties()
		Dim bold As New Bold()
		Dim font As New RunFonts() With {.Ascii = FontName}
		Dim italic As New Italic()
		Dim fontSizeL As New FontSize() With {.Val = CStr(FontSize * 2)}
		' Schema order: fonts, bold, italic, then size.
		styleRunProperties.Append(font)
		If BoldFace Then styleRunProperties.Append(bold)
		If Italics Then styleRunProperties.Append(italic)
		styleRunProperties.Append(fontSizeL)
		style.Append(styleRunProperties)
		styles.Append(style)
	End Sub
	''' <summary>
	''' Finds a paragraph style by its display name and returns that style's id, or Nothing if no
	''' paragraph style has the name.
	''' </summary>
	Public Function GetStyleIdFromStyleName(ByVal styleName As String) As String
		Return WordDoc.MainDocumentPart.StyleDefinitionsPart.Styles.Descendants(Of StyleName)().Where(Function(s) s.Val.Value.Equals(styleName) AndAlso CType(s.Parent, Style).Type.Value = StyleValues.Paragraph) _
			.Select(Function(n) DirectCast(n.Parent, Style).StyleId).FirstOrDefault
	End Function
	''' <summary>
	''' True only when a paragraph style with exactly this id exists in the package's styles part.
	''' </summary>
	Public Function IsStyleIdInDocument(ByVal styleid As String) As Boolean
		' Get access to the Styles element for this document.
		Dim s As Styles = WordDoc.MainDocumentPart.StyleDefinitionsPart.Styles
		If s.Elements(Of Style).Count = 0 Then Return False
		' Here we use a LINQ lambda expression to resolve the style id.
		Dim style As Style = s.Elements(Of Style)().Where(Function(st) (CStr(st.StyleId) = styleid) AndAlso (st.Type.Value = StyleValues.Paragraph)).FirstOrDefault
		Return If(style Is Nothing, False, True)
	End Function
	'Styles
	Private Sub HighlightOn(ByVal R As Run, ByVal Tag As String)
		Dim HC As HighlightColorValues
		Dim H As New Highlight()
		' The character after "[h" picks the colour, so "[h3]" gives Cyan. The digits 0, 8 and 9
		' pass IsMarkupCode and fall through to DarkCyan.
		Select Case Tag.Substring(2, 1)
			Case "1"
				HC = HighlightColorValues.Yellow
			Case "2"
				HC = HighlightColorValues.Green
			Case "3"
				HC = HighlightColorValues.Cyan
			Case "4"
				HC = HighlightColorValues.Magenta
			Case "5"
				HC = HighlightColorValues.DarkYellow
			Case "6"
				HC = HighlightColorValues.Red
			Case "7"
				HC = HighlightColorValues.LightGray
			Case Else
				HC = HighlightColorValues.DarkCyan
		End Select
		H.Val = HC
		R.RunProperties.Highlight = CType(H.CloneNode(True), Highlight)
	End Sub
	Private Sub HighlightOff(ByVal R As Run)
	End Sub
	Private Function StyleOn(ByVal DocB As Body, ByVal Tag As String) As Paragraph
		' "[style=chh]" becomes "chh". The tag has already been lowercased, so the style id is
		' always lowercase.
		Dim ID As String = Tag.Substring(7)
		ID = CompatStd.Replace(ID, "]", "")
		Return NewParagraph(DocB, ID)
	End Function
	Private Sub StyleOff()
	End Sub
	Private Sub BoldOn(ByVal R As Run)
		R.RunProperties.Bold = CType(B_On.CloneNode(True), Bold)
	End Sub
	Private Sub BoldOff(ByVal R As Run)
		R.RunProperties.Bold = CType(B_Off.CloneNode(True), Bold)
	End Sub
	Private Sub UnderlineOn(ByVal R As Run)
		R.RunProperties.Underline = CType(U_On.CloneNode(True), Underline)
	End Sub
	Private Sub UnderlineOff(ByVal R As Run)
		R.RunProperties.Underline = CType(U_Off.CloneNode(True), Underline)
	End Sub
	Private Sub StrikeOn(ByVal R As Run)
		R.RunProperties.Strike = CType(S_On.CloneNode(True), Strike)
	End Sub
	Private Sub StrikeOff(ByVal R As Run)
		R.RunProperties.Strike = CType(S_Off.CloneNode(True), Strike)
	End Sub
	Private Sub ItalicsOn(ByVal R As Run)
		R.RunProperties.Italic = CType(I_On.CloneNode(True), Italic)
	End Sub
	Private Sub ItalicsOff(ByVal R As Run)
		R.RunProperties.Italic = CType(I_Off.CloneNode(True), Italic)
	End Sub
	Private Sub AddText(ByVal DocR As Run, ByVal strText As String)
		' Preserve keeps leading and trailing spaces, which Word would otherwise drop at text
		' boundaries.
		DocR.AppendChild(New Text(strText) With {.Space = SpaceProcessingModeValues.Preserve})
	End Sub
	Private Function NewRun(ByVal DocP As Paragraph, ByVal rPr As RunProperties) As Run
		Dim Rx As Run = DocP.AppendChild(New Run())
		' The cloned properties are the run's first child, ahead of any text added later.
		Rx.AppendChild(Of OpenXmlElement)(rPr.CloneNode(True))
		Return Rx
	End Function
	Private Function NewParagraph(ByVal DocB As Body, Optional ByVal StyleID As String = "scb") As Paragraph
		Dim DocP As Paragraph = New Paragraph()
		ApplyStyleToParagraph(StyleID, DocP)
		Return DocB.AppendChild(DocP)
	End Function
	Private Sub AddPageBreak(ByVal DocB As Body)
		' The page break sits in its own paragraph, and the markup loop then opens a new paragraph
		' after it.
		Dim P As Paragraph = New Paragraph(New Run(New Break() With {.Type = BreakValues.Page}))
		DocB.Append(P)
	End Sub
	Private Sub AlignCenter(ByVal P As Paragraph)
		P.ParagraphProperties.Justification = New Justification() With {.Val = JustificationValues.Center}
	End Sub
	Private Sub AlignLeft(ByVal P As Paragraph)
		P.ParagraphProperties.Justification = New Justification() With {.Val = JustificationValues.Left}
	End Sub
	Private Sub AlignRight(ByVal P As Paragraph)
		P.ParagraphProperties.Justification = New Justification() With {.Val = JustificationValues.Right}
	End Sub
	''' <summary>
	''' Writes a fixed sample exercising the run helpers. It adds no styles part, and any exception
	''' is swallowed.
	''' </summary>
	Private Sub TestExp(ByVal strDocxFilename As String)
		Dim DocB As Body = Nothing
		Dim DocP As Paragraph = Nothing
		Dim DocR As Run = Nothing
		Dim RPr As RunProperties = Nothing
		RPr = New RunProperties(New RunFonts() With {.Ascii = "Palatino Linotype"})
		Try
			Using WordDoc As WordprocessingDocument =
				WordprocessingDocument.Create(strDocxFilename, WordprocessingDocumentType.Document)
				'Create Docx file
				Dim mainPart As MainDocumentPart = WordDoc.AddMainDocumentPart()
				mainPart.Document = New Document()
				DocB = mainPart.Document.AppendChild(New Body())
				DocP = NewParagraph(DocB, "scb")
				DocR = NewRun(DocP, RPr)
				AddText(DocR, "Plain text ")
				BoldOn(DocR) : AddText(DocR, "Bold text ") : BoldOff(DocR)
				AddText(DocR, "Plain text ")
				DocP = NewParagraph(DocB, "scb")
				DocR = NewRun(DocP, RPr)
				DocP = NewParagraph(DocB, "scb")
				DocR = NewRun(DocP, RPr)
				ItalicsOn(DocR) : AddText(DocR, "Italic text ") : ItalicsOff(DocR)
				AddText(DocR, "Plain text ")
				AddPageBreak(DocB)
				DocP = NewParagraph(DocB, "scb")
				DocR = NewRun(DocP, RPr)
				StrikeOn(DocR) : AddText(DocR, "Strikeout text ") : StrikeOff(DocR)
				UnderlineOn(DocR) : AddText(DocR, "Underline text ") : UnderlineOff(DocR)
				AddText(DocR, "Plain text ")
			End Using
		Catch ex As Exception

		End Try
	End Sub
	Public Function IsMarkupCode(ByVal strCode As String) As Boolean
		' minimum markup code is [i] = 3 characters.
		If strCode.Length < 3 Then Return False
		' A plain substring test against the list. Because the markup loop always passes text
		' running from '[' to the first ']', a match there means an exact list entry.
		If "[pb],[b],[u],[i],[s],[/b],[/u],[/i],[/s],[c],[/c],[l],[/l],[r],[/r],[/style]".Contains(strCode.ToLower) Then
			Return True
		ElseIf SecondaryCheck(strCode.ToLower) Then
			Return True
		Else
			Return False
		End If
	End Function
	Private Function SecondaryCheck(ByVal strCode As String) As Boolean
		' Accepts "[style=" followed by letters or digits, or a highlight tag such as "[h1]" or
		' "[/h1]".
		Dim re As New System.Text.RegularExpressions.Regex("\[style=[a-zA-Z0-9]+\]")
		Dim m As System.Text.RegularExpressions.Match
		m = re.Match(strCode)
		If m.Success Then Return True
		re = New System.Text.RegularExpressions.Regex("\[/?h[0-9]\]")
		m = re.Match(strCode)
		If m.Success Then Return True
		Return False
	End Function
End Class
End Namespace
