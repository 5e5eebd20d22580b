Imports System.Text.RegularExpressions
Imports LibLorbeto.Globals

Namespace LibLorbeto
Public Module modResetColours

    '---------------------------------------------------------------------------
    ' Procedure    :   ResetSpecificTextColour
    ' Description  :   Removes mark-up directions in to some RTF around all
    '                  incidences of the specified foreground colour code.
    ' Notes        :   Assumes a mark-up, with actual foreground colour code
    '                  delimited as vbLf
    ' Called By
    '---------------------------------------------------------------------------
    '
    Public Function ResetSpecificTextColour(cRTF As clsRTF, RTF As String, FindColour As Drawing.Color) As String


        Dim Index As Integer
        Dim MatchRegExp As String
        Dim ResetRegExp As String

        Dim MatchRegEx As Regex
        Dim ResetRegEx As Regex

        ' No colours in RTF ?
        If Not RTF.Contains("\colortbl") Then Return RTF

        Try

            ' Ensure FindColour is a Colour in the RTF Colour Table
            RTF = modColourTable.EnsureColourInRTF(cRTF, RTF, FindColour)

            ' Get FindColour's position in the RTF Colour Table
            Index = modColourTable.GetColourIndex(cRTF, RTF, FindColour)

            ' Generate ResetRegExp
            ResetRegExp = "\cf" & Index.ToString

            ' Generate MatchRegExp
            MatchRegExp = "\cf\d+"

            ' Build the expression for the matching reset code
            MatchRegEx = New Regex("\" & ResetRegExp & "[ |\\]")

            ' Build the expression for any colour code
            ResetRegEx = New Regex("\" & MatchRegExp & "[ |\\]")

            ' Replace the colour code with the default colour code
            RTF = Compat.CompatStd.Replace(RTF, ResetRegExp & " ", "\cf0 ", 1, -1, Compat.CompatStd.CompareMethod.Binary)
            ' The trailing space or backslash keeps \cf3 from matching inside \cf31. With index 3,
            ' "\cf3 " becomes "\cf0 ". Matching is case-sensitive.
            RTF = Compat.CompatStd.Replace(RTF, ResetRegExp & "\", "\cf0\", 1, -1, Compat.CompatStd.CompareMethod.Binary)

        Catch ex As Exception
            ' On failure the RTF is returned as changed so far.
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try

        Return RTF


    End Function

    '---------------------------------------------------------------------------
    ' Procedure    :   ResetAllTextColours
    ' Description  :   Removes mark-up directions for color on some RTF
    ' Notes        :   Assumes RTFText comes from a TextBox, with lines
    '                  delimited by vbLf
    ' Called By
    '---------------------------------------------------------------------------
    '
    Public Function ResetAllTextColours(cRTF As clsRTF, RTF As String, FGColour As Drawing.Color) As String

        Dim regEx1 As Regex
        Dim regEx2 As Regex

        regEx1 = New Regex("\\cf[0-9]+ ")
        ' Each code loses its delimiting space too. Every \cf code goes, \cf0 included, so "\cf3
        ' word\cf0\par" becomes "word\par".
        RTF = regEx1.Replace(RTF, "")

        regEx2 = New Regex("\\cf[0-9]+\\")
        ' A backslash that ended the code starts the next control word, so it is put back.
        RTF = regEx2.Replace(RTF, "\")

        Return RTF

    End Function

End Module
End Namespace
