Imports System.Text.RegularExpressions

Namespace LibLorbeto
Public Module modRTFSubs

    '---------------------------------------------------------------------------
    ' Procedure    :   RTFDebugUnused
    ' Description  :   Displays the contents of files from QoH Library Data
    '              :     where the saved RFT text didn't match what was
    '              :     being saved.
    ' Notes        :   Used during development to improve RTF handling
    ' Called By
    '---------------------------------------------------------------------------
    '
    Public Sub RTFDebugUnused(cRTF As clsRTF)

        Dim sTag As String
        Dim sContent As String
        Dim sLibInfo() As String
        Dim sPart As String

        If cRTF.colDoNotMatch.Count > 0 Then
            Try
                ' colDoNotMatch is read from index 1 in groups of four, with the tag second and
                ' the content third.
                sTag = cRTF.colDoNotMatch(2)
                sContent = cRTF.colDoNotMatch(3)

                ' Remove Tag and Content
                For X As Integer = 1 To 4
                    ' Removing item 1 four times drops that whole group, so each call handles only
                    ' one group.
                    cRTF.colDoNotMatch.Remove(1)
                Next

                ' Extract file paths from content
                sLibInfo = Compat.CompatStd.Split(sTag, ".")

                ' Remove these from content
                For X As Integer = 0 To sLibInfo.Count - 1
                    ' Each part but the last is removed with its trailing dot, so tag "a.b.c"
                    ' removes "a.", "b." and "c".
                    sPart = sLibInfo(X)
                    If X < sLibInfo.Count - 1 Then
                        sContent = Compat.CompatStd.Replace(sContent, sPart & ".", "")
                    Else
                        sContent = Compat.CompatStd.Replace(sContent, sPart, "")
                    End If
                Next

                ' Raise debug if anything is left
                If sContent.Length > 0 Then
                    LibLorbeto.Globals.modGlobals.cLog.AddDebug("Incorrect RTF conversion: " & sContent)
                End If
            Catch
            End Try
        End If

    End Sub

    '---------------------------------------------------------------------------
    ' Procedure    :   PlainTextToRTF
    ' Description  :   Converts plain text into a minimal RTF string
    ' Notes        :   Escapes RTF control characters and converts tabs and
    '              :     line breaks to RTF
    ' Called By
    '---------------------------------------------------------------------------
    Public Function PlainTextToRTF(cRTF As clsRTF, Plaintext As String) As String

        ' Null or empty text yields "" rather than an empty RTF group.
        If String.IsNullOrEmpty(Plaintext) Then Return ""

        Try
            PlainTextToRTF = Plaintext

            ' Escape off control characters
            PlainTextToRTF = Compat.CompatStd.Replace(PlainTextToRTF, "\", "\\")
            ' Backslashes are doubled before braces are escaped. The other order would double the
            ' backslashes added here.
            PlainTextToRTF = Compat.CompatStd.Replace(PlainTextToRTF, "{", "\{")
            PlainTextToRTF = Compat.CompatStd.Replace(PlainTextToRTF, "}", "\}")

            ' Start RTF
            PlainTextToRTF = "{\rtf1 " & PlainTextToRTF

            ' Replace TAB with RTF
            PlainTextToRTF = Compat.CompatStd.Replace(PlainTextToRTF, Compat.modCompatGlobals.vbTab, "\tab ")

            ' Replace interanl <CR> with <LF>
            PlainTextToRTF = Compat.CompatStd.Replace(PlainTextToRTF, Compat.modCompatGlobals.vbCrLf, Compat.modCompatGlobals.vbLf)
            ' CRLF is folded first so that one Windows line break gives one \par, not two.
            PlainTextToRTF = Compat.CompatStd.Replace(PlainTextToRTF, Compat.modCompatGlobals.vbCr, Compat.modCompatGlobals.vbLf)

            ' Now replace remaining internal <LF> with RTF
            PlainTextToRTF = Compat.CompatStd.Replace(PlainTextToRTF, Compat.modCompatGlobals.vbLf, "\par ")

            ' End RTF
            PlainTextToRTF = PlainTextToRTF & "}"

            ' Text that was only a single line break gives "" instead of an empty paragraph.
            If PlainTextToRTF = "{\rtf1 \par }" Or PlainTextToRTF = "{\rtf1 }" Then PlainTextToRTF = ""
        Catch ex As Exception
            Throw ex
        End Try


    End Function

    '---------------------------------------------------------------------------
    ' Procedure    :   ReformatRTFParaF
    ' Description  :   Searches for paragraph control marks \fi no, \li no and
    '              :     \sa no and converts to \fi80, \li0 and \sa20 as necessary.
    '---------------------------------------------------------------------------
    '
    Public Function ReformatRTFParaF(cRTF As clsRTF, RTFText As String) As String

        If RTFText.Contains("\fi") Then
            ' Replace internal FirstLine Indent with set \fi80
            Dim reFI As Regex = New Regex("\\fi[0-9]+\\", RegexOptions.None)
            ' RTF units are twips, so \fi80 is a 4 point first-line indent. Only values followed
            ' directly by a backslash are rewritten.
            RTFText = reFI.Replace(RTFText, "\fi80\")
        End If

        ' Ensure \pard text is justified
        If RTFText.Contains("\pard\") Then
            Dim reJ As Regex = New Regex("\\pard\\", RegexOptions.None)
            ' Every call inserts \qj again, so text passed through twice carries it twice.
            RTFText = reJ.Replace(RTFText, "\pard\qj\")
        End If

        ' Get rid of \li no
        If RTFText.Contains("\li") Then
            Dim rePar As Regex = New Regex("\\li[0-9]+\\", RegexOptions.None)
            ' This pass covers \li values ended by a backslash; the next covers those ended by a
            ' space.
            RTFText = rePar.Replace(RTFText, "\li0\")
        End If

        ' Get rid of unwanted \li no
        If RTFText.Contains("\li") Then
            Dim rePar As Regex = New Regex("\\li[0-9]+[ ]", RegexOptions.None)
            RTFText = rePar.Replace(RTFText, "\li0 ")
        End If

        ' Get rid of \sa no
        If RTFText.Contains("\sa") Then
            Dim rePar As Regex = New Regex("\\sa[0-9]+\\", RegexOptions.None)
            ' \sa20 is one point of space after each paragraph.
            RTFText = rePar.Replace(RTFText, "\sa20\")
        End If

        Return RTFText

    End Function

End Module

End Namespace
