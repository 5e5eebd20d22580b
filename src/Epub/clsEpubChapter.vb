' Holds one chapter's raw title, book code, body and flags, and builds from them the encoded
' titles and the finished chapter XHTML by filling placeholder markers in resource templates.
' ParsedContent fills the chapter template with the title, the body and the heading built by
' ChapterHeadingForContent. ChapterLineForTOC fills a manifest line with the ID and file name.
' Titles are stored raw and HTML-encoded only when read.
Option Explicit On
Imports System.Web
Namespace LibLorbeto.Epub
Public Class clsEpubChapter
	Public RawTitle As String = ""
    Public RawBookCode As String = ""
    Public XhtmlID As String = ""
	Public ChID As Integer
	Public Filename As String = ""
    Public UseSuppliedChapterTitle As Boolean
	Public Content As String = ""
    Public SuppressTitle As Boolean
    Public BookTitle As String = ""
    Public SectionTitle As String = ""
    Public NarrativeContent As Boolean
    ' Book code and Chapter title
    Public Function PlainTitle() As String
        Return RawTitle
    End Function
    Public Function PlainBookCode() As String
        Return RawBookCode
    End Function
    Public Function TitleForTOC() As String
        ' The book code is prefixed only when it is non-blank and NarrativeContent is set; e.g.
        ' code "GEN" and title "One" give "GEN - One", encoded as one string.
        If RawBookCode.Trim.Length > 0 AndAlso NarrativeContent Then
            Return HttpUtility.HtmlEncode(RawBookCode & " - " & RawTitle)
        Else
            Return HttpUtility.HtmlEncode(RawTitle)
        End If
    End Function
    Public ReadOnly Property EncodedChapterTitle As String
        Get
            If RawBookCode.Trim.Length > 0 AndAlso NarrativeContent Then
                ' Same condition as TitleForTOC, but the two parts are encoded separately and
                ' joined with " | " rather than " - ".
                Return HttpUtility.HtmlEncode(RawBookCode) & " | " & HttpUtility.HtmlEncode(RawTitle)
            Else
                Return HttpUtility.HtmlEncode(RawTitle)
            End If
        End Get
    End Property
    Public ReadOnly Property EncodedSectionTitle As String
        Get
            Return HttpUtility.HtmlEncode(SectionTitle)
        End Get
    End Property
    Public ReadOnly Property ParsedContent() As String
        Get
            Dim tempContent As String = My.Resources.epub_chapter_content
            ' The title is blanked only when SuppressTitle is set and UseSuppliedChapterTitle is
            ' not, so a supplied title wins over suppression; ChapterHeadingForContent repeats
            ' this test.
            If SuppressTitle AndAlso Not (UseSuppliedChapterTitle) Then
                tempContent = tempContent.Replace("@ChapterTitle@", "")
            Else
                tempContent = tempContent.Replace("@ChapterTitle@", EncodedChapterTitle)
            End If
            ' The body goes in without encoding, because it is already HTML.
            tempContent = tempContent.Replace("@Body@", Content)
            If SuppressTitle AndAlso Not (UseSuppliedChapterTitle) Then
                tempContent = tempContent.Replace("@ChapterContentTitle@", "")
            Else
                tempContent = tempContent.Replace("@ChapterContentTitle@", ChapterHeadingForContent)
            End If

            ' Return the result
            Return tempContent
        End Get
    End Property


    Public ReadOnly Property ChapterLineForTOC As String
        Get
            Return My.Resources.epub_chapter_line.Replace("@ChapterID@", XhtmlID).Replace("@ChapterFile@", Filename)
        End Get
    End Property
    Private ReadOnly Property ChapterHeadingForContent As String
        Get
            Dim tempResult As String = My.Resources.epub_chapter_heading
            tempResult = tempResult.Replace("@ChapterID@", XhtmlID)
            If SuppressTitle AndAlso Not (UseSuppliedChapterTitle) Then
                tempResult = tempResult.Replace("@ChapterTitle@", "")
            Else
                tempResult = tempResult.Replace("@ChapterTitle@", EncodedChapterTitle)
            End If

            ' Return the result
            Return tempResult
        End Get
    End Property

End Class
End Namespace
