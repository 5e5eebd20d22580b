Option Explicit On
Option Strict On

Imports System.Drawing
Imports LibLorbeto.Compat
Imports LibLorbeto.Globals.modGlobals

Namespace LibLorbeto
''' <summary>
''' Colour tables are handled as plain text. An entry is "\redR\greenG\blueB;", and a table is found
''' by its start "{\colortbl". Index 0 is the empty entry after that start, so the first real colour
''' is index 1.
''' </summary>
Public Module modColourTable
    ''' <summary>
    ''' This checks the rtf for the colour, if found, returns the index (if not found, returns 0)
    ''' </summary>
    ''' <remarks></remarks>
    Public Function GetColourIndex(cRTF As clsRTF, ByVal RTF As String, _
    ByVal WhichColour As System.Drawing.Color) As Integer
        Dim lngColourTableIndex As Integer = 0
        Try
            Dim strColourToFind As String = CreateColourString(cRTF, WhichColour)
            Dim strColorTable As String = ExtractColourTable(cRTF, RTF)
            If strColorTable.Contains(strColourToFind) Then
                Dim strLeftOfTable As String
                ' Instr is 1-based, so subtracting 1 gives the 0-based start of the match, and the
                ' substring is everything before it.
                strLeftOfTable = strColorTable.Substring _
                    (0, Instr(strColorTable, strColourToFind, CompareMethod.Text) - 1)
                ' Each earlier entry holds one \red, so the count plus 1 is the entry's index.
                ' Example: yellow in {\colortbl ;\red0\green0\blue0;\red255\green255\blue0;} has
                ' one \red before it, so it returns 2.
                lngColourTableIndex = cText.CountStringInString(strLeftOfTable, "\red", CompareMethod.Text) + 1
            Else
                lngColourTableIndex = 0
            End If
        Catch ex As System.Exception
            ' Any failure also returns 0, which callers read as not found.
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
        Return lngColourTableIndex
    End Function

    ''' <remarks>
    ''' The Index of the Colour you are trying to find in the rtf.
    ''' This index is 1-based, so if index = 0, black is returned
    ''' (since that is the default).  Index = 1 returns the first
    ''' colour in the ColourTable.  An index past the end of the
    ''' table also returns black.
    ''' </remarks>
    Public Function GetColour(cRTF As clsRTF, ByVal RTF As String, ByVal Index As Integer) As System.Drawing.Color

        If Index = 0 Then
            GetColour = System.Drawing.Color.Black
        Else
            Dim ColourArray() As String
            ' Element 0 is "{\colortbl ", the text before the first ";", so element Index is the
            ' Index-th colour. The last element is "}", which reads as black. With no table the
            ' split gives one empty element, so every index above 0 is black.
            ColourArray = Split(ExtractColourTable(cRTF, RTF), ";")
            If Index < ColourArray.Length Then
                GetColour = ColourFromColourString(ColourArray(Index))
            Else
                GetColour = System.Drawing.Color.Black
            End If
        End If

    End Function
    ''' <summary>
    ''' Example:
    '''   strColour = "\red255\green0\blue0"
    ''' returns Red.  Anything that can't be read returns Black.
    ''' </summary>
    ''' <param name="strColour"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ColourFromColourString(ByVal strColour As String) As System.Drawing.Color
        If strColour.Contains("\red") Then
            Dim strRGBColour() As String
            ' Element 0 is the empty text before the leading backslash, so red, green and blue are
            ' elements 1 to 3.
            strRGBColour = Split(strColour, "\")
            strRGBColour(1) = Replace(strRGBColour(1), "red", "")
            strRGBColour(2) = Replace(strRGBColour(2), "green", "")
            strRGBColour(3) = Replace(strRGBColour(3), "blue", "")
            ' CInt fails on text that isn't a number, and FromArgb fails on a value outside 0 to
            ' 255. Both end in black.
            Try
                Return System.Drawing.Color.FromArgb _
                (CInt(strRGBColour(1)), CInt(strRGBColour(2)), CInt(strRGBColour(3)))
            Catch ex As System.Exception
                cLog.AddWarning(ex, System.Reflection.MethodBase.GetCurrentMethod)
                Return System.Drawing.Color.Black
            End Try
        Else
            Return System.Drawing.Color.Black
        End If
    End Function

    Public Function CreateColourTable(cRTF As clsRTF, ByVal FirstColour As System.Drawing.Color) As String
        ' The ";" before the colour is the empty default entry, so FirstColour gets index 1. The
        ' start text must stay "{\colortbl ;" or ExtractColourTable won't find the table.
        Return "{\colortbl ;" & CreateColourString(cRTF, FirstColour) & "}"
    End Function

    ''' <summary>
    ''' The trailing ";" ends the entry, so a search for this text matches one whole entry.
    ''' </summary>
    Public Function CreateColourString(cRTF As clsRTF, ByVal Colour As System.Drawing.Color) As String
        'returns;   \red32\green32\blue32;
        Return "\red" & Format(Colour.R) & "\green" & Format(Colour.G) & "\blue" & Format(Colour.B) & ";"
    End Function

    Public Function ColoursInTable(cRTF As clsRTF, ByVal ColourTable As String) As Integer
        ' Only real entries are counted, because the empty default entry has no \red.
        ColoursInTable = cText.CountStringInString(ColourTable, "\red", CompareMethod.Text)
    End Function

    Public Function ColoursInRTF(cRTF As clsRTF, ByVal RTF As String) As Integer
        Dim ColorTable As String = ExtractColourTable(cRTF, RTF)
        ColoursInRTF = ColoursInTable(cRTF, ColorTable)
    End Function

    ''' <summary>
    ''' Adds the colour to the end of the colour table of the rtf (or creates a colour table
    ''' right after the font table if there is none).
    ''' </summary>
    ''' <param name="RTF"></param>
    ''' <param name="NewColour"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AddToColourTableInRTF(cRTF As clsRTF, ByVal RTF As String, ByVal NewColour As System.Drawing.Color) As String
        Try
            Dim strNewColour As String = CreateColourString(cRTF, NewColour)
            ' The colour text is searched for in the whole RTF, and nothing is added if it is
            ' present, so this never appends a duplicate entry.
            If RTF.Contains(strNewColour) Then
                Return RTF
            End If
            Dim ColourTable As String = ExtractColourTable(cRTF, RTF)
            Dim NewColourTable As String
            If ColourTable.Length = 0 Then
                'try to create one right after the font table
                Dim FontTable As String = ExtractFontTable(RTF)
                NewColourTable = CreateColourTable(cRTF, NewColour)
                If FontTable.Length > 0 Then
                    ' The new table goes straight after the font table, which is its place in an
                    ' RTF header.
                    RTF = Replace(RTF, FontTable, FontTable & NewColourTable)
                Else
                    ' Without either table the RTF is returned unchanged, so GetColourIndex still
                    ' gives 0 for this colour.
                    cLog.AddAction("Could not find a colortbl OR fonttbl in the rtf. Cannot mark spelling errors, characters, etc.")
                    Return RTF
                End If
            Else
                'remove the final brace, add the colour string, bring back the brace
                NewColourTable = ColourTable.Substring(0, ColourTable.Length - 1) & strNewColour & "}"
                RTF = Replace(RTF, ColourTable, NewColourTable)
            End If
        Catch ex As System.Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
        Return RTF
    End Function

    Public Function ExtractColourTable(cRTF As clsRTF, ByVal RTF As String) As String
        ' The table ends at the first "}" after the start, since entries built here hold no
        ' braces. An empty result means there is no table, and AddToColourTableInRTF relies on
        ' that.
        ' Both "{\colortbl ;" and the word processors' "{\colortbl;" start a table.
        Return cXML.ExtractWithTags(RTF, "{\colortbl", "}")
    End Function
    Private Function ExtractFontTable(ByVal RTF As String) As String
        ' A font table ends with ";}}": the last font entry closes, then the table closes.
        Return cXML.ExtractWithTags(RTF, "{\fonttbl", ";}}")
    End Function

    ''' <summary>
    ''' Adds the colour to the colour table of the rtf if it isn't there yet.
    ''' </summary>
    ''' <remarks></remarks>
    Public Function EnsureColourInRTF(cRTF As clsRTF, ByVal RTF As String, ByVal Colour As System.Drawing.Color) As String
        Try
            ' 0 means absent. Callers must read the index again afterwards, because adding the
            ' colour changes the RTF.
            If GetColourIndex(cRTF, RTF, Colour) = 0 Then
                RTF = AddToColourTableInRTF(cRTF, RTF, Colour)
            End If
        Catch ex As System.Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
        EnsureColourInRTF = RTF
    End Function


End Module
End Namespace
