' Runs a comparison suite in which each test passes one shared sample string to a current text,
' XML or file helper and to its older counterpart, then hands both outputs to GetResults.
' RunTestSuite resets Passed and SBReport, then appends each test's report in a fixed order. Any
' mismatch sets Passed to False, so Passed describes only the latest run and should be read after
' RunTestSuite returns. The sample inputs come from the module fields and from embedded resources.
Imports LibLorbeto.Compat
Imports LibLorbeto.Globals

Namespace LibLorbeto.SJTestSuite
Public Module modTestSuite
    ''' <summary>
    ''' Collection helper used only to flatten the results of ExtractAllBetween into strings that
    ''' GetResults can compare.
    ''' </summary>
    Private cCol As New clsCollections
    ''' <summary>
    ''' Mixes letters with punctuation and an embedded double quote, so both filename cleaners have
    ''' characters to act on.
    ''' </summary>
    Private TestStringDirtyFilename As String = "Thi?sIsAn" & ascii_DblQuote & "Ill%#$@*gal.file"
    Private TestStringDoubleQuotesWrapped As String = ascii_DblQuote & "This is a string enclosed in double quotes" & ascii_DblQuote
    Private TestStringFancyQuotes As String = My.Resources.TestSuiteFancyQuotes
    Private TestStringSingleQuotesWrapped As String = "'This is a string enclosed in single quotes'"
    Private TestStringXML As String = My.Resources.TestSuiteXML
    Private UnicodeTorture As String = ""
    ''' <summary>
    ''' Set to True when RunTestSuite starts and set to False by GetResults on any mismatch; nothing
    ''' in this module sets it back to True during a run.
    ''' </summary>
    Public Passed As Boolean
    ''' <summary>
    ''' Accumulates one block per test; on a pass, a block is just the title line and a separator.
    ''' </summary>
    Public SBReport As New Text.StringBuilder
    '--------------------------------------------------------------------------------------------------------
    Public Sub RunTestSuite()
        'initialise
        Passed = True
        ' Clearing here keeps reports from earlier runs from piling up in the shared builder.
        SBReport.Clear()
        'run tests
        SBReport.AppendLine(RunTestStripSingle)
        SBReport.AppendLine(RunTestStripDouble)
        SBReport.AppendLine(RunTestFancyQuotes)
        SBReport.AppendLine(RunTestRemovePunctuation)
        SBReport.AppendLine(RunTestCRLF)
        SBReport.AppendLine(RunTestStringInString)
        SBReport.AppendLine(RunTestWordCount)
        SBReport.AppendLine(RunTestStripTags)
        SBReport.AppendLine(RunTestCRLFToSpaces)
        SBReport.AppendLine(RunTestExtractFromTags)
        SBReport.AppendLine(RunTestExtractAllBetween)
        SBReport.AppendLine(RunTestRemoveIllegalFileChars)
        ' Both values of RetainUnderScore are run, so each branch of the underscore handling is
        ' compared separately.
        SBReport.AppendLine(RunTestStripNonAlphaUnderscore(True))
        SBReport.AppendLine(RunTestStripNonAlphaUnderscore(False))
        ' Two different keep sets are run, so the comparison covers more than one set of retained
        ' symbols.
        SBReport.AppendLine(RunTestStripNonAlphaWhileKeeping("^#*"))
        SBReport.AppendLine(RunTestStripNonAlphaWhileKeeping("&!_?"))
        SBReport.AppendLine(RunTestStripNonAlphaFromStart)
        SBReport.AppendLine(RunTestEatFromEnd)
    End Sub

    Private Function RunTestExtractAllBetween() As String
        'get new version result (return both string and tag)
        Dim coll1 As New clsCollection(Of String)
        Dim coll2 As New clsCollection(Of String)
        Dim strOrig As String = TestStringXML
        Dim OutString As String
        Dim OutStringOld As String
        ' Both versions receive the same source, tags and flags, so any difference in the gathered
        ' items points to the extraction logic itself.
        cXML.ExtractAllBetween(strOrig, "<WC>", "</WC>", coll1, False)
        'get archive version result (return both string and tag)
        cXML.ExtractAllBetweenOld(strOrig, "<WC>", "</WC>", coll2, False)
        ' The collections are flattened to text because GetResults compares strings only.
        OutString = cCol.CollectionToString(coll1)
        OutStringOld = cCol.CollectionToString(coll2)
        ' The collections are reused for the second pass; clearing them keeps items from the first
        ' pass out of the string-only comparison.
        coll1.Clear()
        coll2.Clear()
        'get new version result (return string only)
        cXML.ExtractAllBetween(strOrig, "<WC>", "</WC>", coll1, True, True)
        'get archive version result (return string only)
        cXML.ExtractAllBetweenOld(strOrig, "<WC>", "</WC>", coll2, True, True)

        ' Each version's output from both passes is joined into one string, so a mismatch in
        ' either pass fails this single test.
        OutString &= cCol.CollectionToString(coll1)
        OutStringOld &= cCol.CollectionToString(coll2)
        Return GetResults("ExtractAllBetween", strOrig, OutStringOld, OutString)
    End Function

    Private Function RunTestStripNonAlphaFromStart() As String
        Dim strOrig As String = TestStringFancyQuotes
        ' The new variant takes an extra False argument that the old one lacks, so this test
        ' compares only that setting against the old behaviour.
        Dim strNew As String = cText.RemoveNonAlphaFromStart(strOrig, False)
        Dim strOld As String = cText.RemoveNonAlphaFromStart_Old(strOrig)
        Return GetResults("Strip non alpha from start ", strOrig, strOld, strNew)
    End Function

    Private Function RunTestStripNonAlphaUnderscore(ByVal RetainUnderScore As Boolean) As String
        Dim strOrig As String = TestStringFancyQuotes
        ' The trailing False is an extra argument passed only to the new variant; the old one is
        ' called with RetainUnderScore alone.
        Dim strNew As String = cText.RemoveNonAlphaNumericF(strOrig, RetainUnderScore, False)
        Dim strOld As String = cText.RemoveNonAlphaNumericF_old(strOrig, RetainUnderScore)
        Return GetResults("Strip non alpha (RetainUnderScore is " & RetainUnderScore & ") ", strOrig, strOld, strNew)
    End Function

    Private Function RunTestStripNonAlphaWhileKeeping(ByVal KeepString As String) As String
        Dim strOrig As String = TestStringFancyQuotes
        Dim strNew As String = cText.RemoveNonAlphaNumericF(strOrig, KeepString, False)
        Dim strOld As String = cText.RemoveNonAlphaNumericF_old(strOrig, KeepString)
        Return GetResults("Strip non alpha (Keep string is " & KeepString & ") ", strOrig, strOld, strNew)
    End Function

    Private Function RunTestStripTags() As String
        Dim strOrig As String = TestStringXML
        Dim strNew As String = cText.StripBetweenTagsF(strOrig, "<wc>", "</wc>")
        Dim strOld As String = cText.StripBetweenTagsF_Old(strOrig, "<wc>", "</wc>")
        Return GetResults("Strip selected tags", strOrig, strOld, strNew)
    End Function

    Private Function RunTestRemoveIllegalFileChars() As String
        Dim strOrig As String = TestStringDirtyFilename
        Dim strNew As String = cFile.RemoveIllegalChars(strOrig)
        Dim strOld As String = cFile.RemoveIllegalCharsOld(strOrig)
        Return GetResults("Remove Illegal Filename Chars", strOrig, strOld, strNew)
    End Function

    Private Function RunTestExtractFromTags() As String
        Dim strOrig As String = TestStringXML
        Dim strNew As String = cXML.ExtractFromTags(strOrig, "<WCLog>", "</WCLog>", False)
        Dim strOld As String = cXML.ExtractFromTagsOld(strOrig, "<WCLog>", "</WCLog>", False)
        ' Each of the three GetResults calls can set Passed to False on its own, and the three
        ' reports are joined with newlines.
        Dim strSingle As String = GetResults("Extract From Tags", strOrig, strOld, strNew)
        strNew = cXML.ExtractFromTags(strOrig, "<WC>", "</WC>", False)
        strOld = cXML.ExtractFromTagsOld(strOrig, "<WC>", "</WC>", False)
        Dim strMulti As String = GetResults("Extract From Tags (multiple present)", strOrig, strOld, strNew)
        strNew = cXML.ExtractFromTags(strOrig, "<WCLog>", "</WCLog>", True)
        strOld = cXML.ExtractFromTagsOld(strOrig, "<WCLog>", "</WCLog>", True)
        Dim strWith As String = GetResults("Extract With Tags", strOrig, strOld, strNew)
        Return strSingle & vbNewLine & strMulti & vbNewLine & strWith
    End Function

    Private Function RunTestWordCount() As String
        Dim strOrig As String = TestStringFancyQuotes
        ' Three labelled counts are built into one string for each version, so the default call
        ' and both flag combinations are checked in a single comparison.
        Dim strNew = "Wordcount: " & cText.Wordcount(strOrig) & vbNewLine &
                "No Comments: " & cText.Wordcount(strOrig, True, False) & vbNewLine &
                "Join Hyphens: " & cText.Wordcount(strOrig, False, True)
        Dim strOld = "Wordcount: " & cText.WordcountOld(strOrig) & vbNewLine &
                "No Comments: " & cText.WordcountOld(strOrig, True, False) & vbNewLine &
                "Join Hyphens: " & cText.WordcountOld(strOrig, False, True)
        Return GetResults("Wordcount", strOrig, strOld, strNew)
    End Function

    Private Function RunTestEatFromEnd() As String
        Dim strOrig As String = TestStringFancyQuotes
        Dim strNew As String = cText.EatFromEnd(strOrig, " */")
        Dim strOld As String = cText.EatFromEnd_Old(strOrig, " */")
        Return GetResults("Eat from end ( */)", strOrig, strOld, strNew)
    End Function

    Private Function RunTestStringInString() As String
        Dim strOrig As String = TestStringXML
        ' The same compare mode is passed to both versions, so the lowercase tag is matched under
        ' identical rules.
        Dim strNew = "<wc> count: " & cText.CountStringInString(strOrig, "<wc>", CompatStd.CompareMethod.Text)
        Dim strOld = "<wc> count: " & cText.CountStringInStringOld(strOrig, "<wc>", CompatStd.CompareMethod.Text)
        Return GetResults("Count Strings in string", strOrig, strOld, strNew)
    End Function

    Private Function RunTestCRLF() As String
        Dim strOrig As String = TestStringFancyQuotes
        Dim strNew As String = cText.StripCRLF(strOrig)
        Dim strOld As String = cText.StripCRLFOld(strOrig)
        Return GetResults("Strip all CRLF", strOrig, strOld, strNew)
    End Function

    Private Function RunTestCRLFToSpaces() As String
        Dim strOrig As String = TestStringFancyQuotes
        Dim strNew As String = cText.CRLFToSpaces(strOrig)
        Dim strOld As String = cText.CRLFToSpacesOld(strOrig)
        Return GetResults("CRLF to spaces", strOrig, strOld, strNew)
    End Function

    Private Function RunTestStripSingle() As String
        Dim strOrig As String = TestStringSingleQuotesWrapped
        Dim strNew As String = cText.StripSingleQuotes(strOrig)
        Dim strOld As String = cText.StripSingleQuotesOld(strOrig)
        Return GetResults("RemoveEnclosingSingleQuotes", strOrig, strOld, strNew)
    End Function

    Private Function RunTestStripDouble() As String
        Dim strOrig As String = TestStringDoubleQuotesWrapped
        Dim strNew As String = cText.StripDblQuotes(strOrig)
        Dim strOld As String = cText.StripDblQuotesOld(strOrig)
        Return GetResults("RemoveEnclosingDoubleQuotes", strOrig, strOld, strNew)
    End Function

    Private Function RunTestFancyQuotes() As String
        Dim strOrig As String = TestStringFancyQuotes
        Dim strNew As String = cText.ConvertFancyQuotes(strOrig)
        Dim strOld As String = cText.ConvertFancyQuotesOld(strOrig)
        Return GetResults("Convert Fancy Quotes", strOrig, strOld, strNew)
    End Function

    Private Function RunTestRemovePunctuation() As String
        Dim strOrig As String = TestStringFancyQuotes
        Dim strNew As String = cText.RemoveAllPunctuation(strOrig)
        Dim strOld As String = cText.RemoveAllPunctuationOld(strOrig)
        Dim strOut As String = GetResults("Remove Punctuation", strOrig, strOld, strNew)
        strNew = cText.RemoveAllPunctuation(strOrig, "-_")
        strOld = cText.RemoveAllPunctuationOld(strOrig, "-_")
        strOut &= vbNewLine & GetResults("Remove Selected Punctuation", strOrig, strOld, strNew)
        Return strOut
    End Function

    ''' <summary>
    ''' Builds the full report before comparing, but returns it only on failure; on a pass it
    ''' returns just the title and a separator.
    ''' </summary>
    Private Function GetResults(ByVal Title As String, ByVal strOrig As String, ByVal strOld As String, ByVal strNew As String) As String
        Dim strOut As String = Title & vbNewLine & "Original:" & vbNewLine & strOrig & vbNewLine &
            vbNewLine & "Old version:" & vbNewLine & strOld & vbNewLine & vbNewLine & "New version:" & vbNewLine & strNew
        If strOld = strNew Then
            Return "Passed: " & Title & vbNewLine & "-------------------------"
        Else
            Passed = False
            ' A per-character listing is produced only when the lengths match, because the loop
            ' indexes strOld at every position of strNew.
            If strNew.Length = strOld.Length Then
                For i = 0 To strNew.Length - 1
                    If Not strNew(i) = strOld(i) Then
                        ' Positions are reported from 1. For example, new "abd" against old "abc"
                        ' yields "different char at 3 d vs c".
                        strOut &= "different char at " & i + 1 & " " & strNew(i) & " vs " & strOld(i) & vbNewLine
                    End If
                Next
            Else
                ' When the lengths differ, no positions are listed, only this note.
                strOut &= vbNewLine & "Strings are different lengths" & vbNewLine
            End If
            Return strOut & vbNewLine & "FAILED" & vbNewLine & "-------------------------"
        End If
    End Function

End Module
End Namespace
