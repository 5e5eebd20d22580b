Option Explicit On
Option Strict On

Imports System.Drawing
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Diagnostics.CodeAnalysis
Imports LibLorbeto.Compat
Imports LibLorbeto.Globals

Namespace LibLorbeto.XMLClasses
    ''' <summary>
    ''' A stateless helper that writes values between tags and finds them again by text search, not
    ''' by parsing a document. Reads take the first occurrence and ignore case. Each Enclose* method
    ''' pairs with the Extract* method of the same type.
    ''' </summary>
    Public Class clsXml
        ''' <summary>
        ''' Returns the header string for a UTF encoded XML string.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property XMLHeaderUTF() As String
            Get
                Dim strHeader As String
                strHeader = "<?xml version=""1.0"" encoding=" & Convert.ToChar(34) & "utf-8" &
                    Convert.ToChar(34) & "?>"
                Return strHeader
            End Get
        End Property

        ''' <summary>
        ''' Returns the header string for a UTF encoded XML string. V6 
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property XMLHeaderV6() As String
            Get
                ' Identical to XMLHeaderUTF.
                Return XMLHeaderUTF
            End Get
        End Property

        ''' <summary>
        ''' Returns the XML header depending on system encoding
        ''' </summary>
        ''' <value>XML header</value>
        ''' <returns>XML header</returns>
        ''' <remarks></remarks>
        Public ReadOnly Property XMLHeaderSysEnc() As String
            Get
                ' Identical to XMLHeaderV5.
                Return XMLHeaderV5
            End Get
        End Property
        ''' <summary>
        ''' Returns the XML header for the system encoding.
        ''' </summary>
        ''' <value>XML header</value>
        ''' <returns>XML header</returns>
        ''' <remarks></remarks>
        Public ReadOnly Property XMLHeaderV5() As String
            Get
                Dim strHeader As String
                ' BodyName follows the runtime's default encoding, so the declared encoding can
                ' differ between hosts. Text must be saved in that same encoding.
                Dim strEncoding As String = System.Text.Encoding.Default.BodyName
                strHeader = "<?xml version=""1.0"" encoding=""" & strEncoding &
                    """?>"
                Return strHeader
            End Get
        End Property


        'Note that with any decoding functions, such as Extract*(etc),
        ' the String is html decoded (%xx and &#xx)
        ' and returned in unicode. This means that the string must 
        ' (secretly) be html encoded for storage.

        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Given a piece of XML code, this function will extract the text inside the tag
        ''' where both the start and end tags are TagText.
        ''' </summary>
        ''' <param name="strData">XML code to search</param>
        ''' <param name="TagText">Single tag to find (open and close tags are the same)</param>
        ''' <returns>String found between the specified tags</returns>
        ''' <remarks>	Given XML code
        ''' 		Dim strText As String = 	XMLex.Extract(strXML,"HELLO")
        ''' </remarks>
        ''' ----------------------------------------------------------------------------
        Public Function Extract(ByVal strData As String, ByVal TagText As String) As String
            Return ExtractFromTags(strData, _
                CreateOpenTag(TagText), _
                CreateCloseTag(TagText), _
                False)
        End Function


        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Given a piece of XML code, this function will extract the text inside the 
        ''' specified tags.
        ''' </summary>
        ''' <param name="strData">XML code to search</param>
        ''' <param name="StartTag">Open tag, e.g. &lt;HELLO&gt;</param>
        ''' <param name="EndTag">Close tag, e.g. &lt;\HELLO&gt;</param>
        ''' <returns>String found between the specified tags</returns>
        ''' <remarks>	
        ''' Given XML code
        ''' 		Dim strText As String = 	XMLex.Extract(strXML,"<HELLO>","</HELLO>")
        ''' </remarks>
        ''' ----------------------------------------------------------------------------
        Public Function Extract(ByVal strData As String, _
                ByVal StartTag As String, _
                ByVal EndTag As String) As String
            Return ExtractFromTags(strData, StartTag, EndTag, False)
        End Function
        ''' <summary>
        ''' Identical to Extract.
        ''' </summary>
        Public Function ExtractBetweenTags(ByVal strData As String, ByVal TagText As String) As String
            Return ExtractFromTags(strData, _
                CreateOpenTag(TagText), _
                CreateCloseTag(TagText), False)
        End Function
        Public Function ExtractBetweenTags(ByVal strData As String, ByVal StartTag As String, ByVal EndTag As String) As String
            Return ExtractFromTags(strData, StartTag, EndTag, False)
        End Function
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Returns the close tag from an open tag, e.g. "&lt;tag&gt;" to "&lt;/tag&gt;"
        ''' </summary>
        ''' <param name="OpenTag">Open tag</param>
        ''' <returns>Close tag</returns>
        ''' <remarks></remarks>
        ''' ----------------------------------------------------------------------------
        Public Function ConvertToCloseTag(ByVal OpenTag As String) As String
            ' Every "<" gains a "/" and attributes are kept: "<x id=1>" becomes "</x id=1>".
            Return OpenTag.Replace("<", "</")
        End Function
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Given a piece of XML code, this function will extract and return the string 
        ''' found between the specified tags including those tags.
        ''' </summary>
        ''' <param name="strData">XML code to search</param>
        ''' <param name="StartTag">Open tag, e.g. &lt;HELLO&gt;</param>
        ''' <param name="EndTag">Close tag, e.g. &lt;\HELLO&gt;</param>
        ''' <returns>String found between the specified tags</returns>
        ''' <remarks>	
        ''' Given XML code
        ''' 		Dim strText As String = 	XMLex.Extract(strXML,"<HELLO>","</HELLO>")
        ''' </remarks>
        ''' ----------------------------------------------------------------------------
        Public Function ExtractWithTags(ByVal strData As String, _
                ByVal StartTag As String, _
                ByVal EndTag As String) As String
            Return ExtractFromTags(strData, StartTag, EndTag, True)
        End Function

        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Extracts string within the specified tags. If keepTags is True, then the string
        ''' returned INCLUDES the tags in the string. 
        ''' </summary>
        ''' <param name="strData">String to extract (input)</param>
        ''' <param name="StartTag">Open tag</param>
        ''' <param name="EndTag">Close tag</param>
        ''' <param name="KeepTags">True if enclosing tags should be kept.</param>
        ''' <returns>String within / including the tags, as specified. </returns>
        ''' <remarks></remarks>
        ''' ----------------------------------------------------------------------------
        Public Function ExtractFromTags(ByVal strData As String, _
                ByVal StartTag As String, _
                ByVal EndTag As String, _
                ByVal KeepTags As Boolean) As String

            Try

                ' Nothing or empty data returns "" rather than throwing.
                If String.IsNullOrEmpty(strData) Then Return ""
                If String.IsNullOrEmpty(StartTag) Then Return ""

                ' The tags are escaped, so '.', '?' or '[' in a tag is matched literally. The lazy
                ' group takes the first start tag and the nearest end tag after it.
                ' "<a>1</a><a>2</a>" gives "1", and nested "<a><a>x</a></a>" gives "<a>x".
                Dim pattern As String =
        Regex.Escape(StartTag) & "(.*?)" &
        Regex.Escape(EndTag)

                ' IgnoreCase lets "<NAME>" match "<name>". Singleline lets content span line
                ' breaks. Matching is plain text, so a tag inside a comment or CDATA section also
                ' counts.
                Dim found As Match =
        Regex.Match(strData, pattern,
        RegexOptions.IgnoreCase Or RegexOptions.Singleline)

                ' No match and an empty element both return "", so callers cannot tell them apart.
                If Not found.Success Then Return ""

                If KeepTags Then
                    Return found.Value
                Else
                    Return found.Groups(1).Value
                End If

            Catch
                ' On an exception, for example a Nothing EndTag reaching Regex.Escape, the entire
                ' input is returned, not "".
                Return strData
            End Try

        End Function

        Public Function ExtractFromTagsOld(ByVal strData As String, ByVal StartTag As String, _
                ByVal EndTag As String, ByVal KeepTags As Boolean) As String
            Dim lenTag As Integer = StartTag.Length
            Dim startpoint, endpoint As Integer
            Dim strOut As String

            'Checkthat it starts with e.g. <tag>, and if so, ends with </tag>
            ExtractFromTagsOld = ""

            ' Positions from Instr are 1-based, with 0 meaning not found. The Text comparison
            ' ignores case.
            startpoint = CompatStd.Instr(1, strData, StartTag, CompatStd.CompareMethod.Text)
            If startpoint <> 0 Then
                ' Example: "<a>xy</a>" with "<a>" gives startpoint 1, which becomes 4. The close
                ' tag is then found at 6, and Substring(3, 2) returns "xy".
                startpoint = startpoint + lenTag
                endpoint = CompatStd.Instr(startpoint, strData, EndTag, CompatStd.CompareMethod.Text)
                'If its the last piece of XML
                If endpoint = 0 Then
                    'There is no close tag
                    strOut = strData.Substring(startpoint - lenTag - 1)
                Else
                    If KeepTags Then
                        ' In the same example, KeepTags takes Substring(0, (6 - 1) + 4), which is
                        ' the full "<a>xy</a>".
                        strOut = strData.Substring(startpoint - lenTag - 1, (endpoint - (startpoint - lenTag)) + EndTag.Length)
                    Else
                        strOut = strData.Substring(startpoint - 1, endpoint - startpoint)
                    End If
                End If
                ' Every further exact-case copy of either tag is also removed from the result,
                ' including nested ones.
                If Not KeepTags Then
                    strOut = strOut.Replace(StartTag, "")
                    strOut = strOut.Replace(EndTag, "")
                End If

                ExtractFromTagsOld = If(strOut, "")
            End If

        End Function

        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Removes occurence(s) of Character from StringtoStrip.
        ''' </summary>
        ''' <param name="StringtoStrip">String to strip</param>
        ''' <param name="Character">Character to strip</param>
        ''' <returns>String with character removed</returns>
        ''' <remarks>Case insensitive</remarks>
        ''' ----------------------------------------------------------------------------
        Public Function RemoveCharF(ByVal StringtoStrip As String, ByVal Character As String) As String

            ' VB's "=" treats Nothing as "", so a Nothing Character also returns the input
            ' unchanged.
            If Character = "" Then Return StringtoStrip
            Return CompatStd.Replace(StringtoStrip, Character, "", 1, -1, CompatStd.CompareMethod.Text)
        End Function

        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Removes all found 'Character's from the StringtoStrip
        ''' </summary>
        ''' <param name="StringtoStrip">String to remove characters from</param>
        ''' <param name="Characters">Characters to remove from StringToStrip</param>
        ''' <returns>Stripped string</returns>
        ''' <remarks></remarks>
        ''' ----------------------------------------------------------------------------
        Public Function RemoveChars(ByVal StringtoStrip As String, ByVal Characters As String) As String
            ' An empty Characters value returns the input unchanged, even Nothing or whitespace.
            ' Otherwise, whitespace-only input returns "".
            If Characters.Length = 0 Then
                Return StringtoStrip
            ElseIf CompatStd.IsNullOrWhiteSpace(StringtoStrip) Then
                Return ""
            End If
            Dim sNewString As String = StringtoStrip

            ' Each character is removed on its own, so "ab" removes every 'a' and every 'b', not
            ' the pair "ab".
            For Each sChar As String In Characters
                sNewString = CompatStd.Replace(sNewString, sChar, "", 1, -1, CompatStd.CompareMethod.Text)
            Next

            Return sNewString
        End Function
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Encloses the passed string sText with TagText, e.g. sText becomes "&lt;tagText&gt;" + sText + "&lt;/tagText&gt;"
        ''' </summary>
        ''' <param name="sText">sText to enclose</param>
        ''' <param name="TagText">tag to use for enclosure</param>
        ''' <returns>XML-compliant string</returns>
        ''' <remarks></remarks>
        ''' ----------------------------------------------------------------------------
        Public Function EncloseString(ByVal sText As String, ByVal TagText As String) As String

            Return EncloseString(sText,
                CreateOpenTag(TagText),
                CreateCloseTag(TagText))

        End Function
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Encloses the passed string sText with StartTag and Endtag.
        ''' </summary>
        ''' <param name="sText">String to encode</param>
        ''' <param name="StartTag">open tag</param>
        ''' <param name="EndTag">close tag</param>
        ''' <returns>Enclosed string - XML complient</returns>
        ''' <remarks>
        ''' The string is HTML-encoded before it is enclosed.
        ''' </remarks>
        ''' ----------------------------------------------------------------------------
        Public Function EncloseString(ByVal sText As String, ByVal StartTag As String, ByVal EndTag As String) As String

            ' HtmlEncode makes '<' and other reserved characters harmless inside the tags. Read
            ' the value back with ExtractString. Example: "a<b" is stored as "a%3cb".
            EncloseString = StartTag + HtmlEncode(sText) + EndTag

        End Function
        Public Function EncloseRTF(ByVal strRTF As String, ByVal StartTag As String, ByVal EndTag As String) As String

            ' The content is not encoded, so it must not contain EndTag in any case. Extraction
            ' stops at the first EndTag.
            EncloseRTF = StartTag + strRTF + EndTag

        End Function
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Encloses the passed date (dDate) within the specified tag.
        ''' </summary>
        ''' <param name="dDate">Date to encode</param>
        ''' <param name="TagText">Tag to use</param>
        ''' <returns>Enclosed date</returns>
        ''' <remarks></remarks>
        ''' ----------------------------------------------------------------------------
        Public Function EncloseDate(ByVal dDate As Date, ByVal TagText As String) As String
            EncloseDate = EncloseDate(dDate, _
                CreateOpenTag(TagText), _
                CreateCloseTag(TagText))
        End Function
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Encloses the passed date (dDate) within the specified tags
        ''' </summary>
        ''' <param name="dDate">Date to encode</param>
        ''' <param name="StartTag">Open tag</param>
        ''' <param name="EndTag">Close tag</param>
        ''' <returns>Enclosed date</returns>
        ''' <remarks>	
        ''' Dim dDate As New Date()
        ''' 
        ''' Call XMLex.EncloseDate(dDate,"<Date>","</Date>")
        ''' </remarks>
        ''' ----------------------------------------------------------------------------
        Public Function EncloseDate(ByVal dDate As Date, ByVal StartTag As String, ByVal EndTag As String) As String
            Dim sDate As String
            ' ExtractDate reads this with Date.TryParse in the current culture.
            sDate = DateToString(dDate)
            Return StartTag & sDate & EndTag
        End Function

        Public Function EncloseDateWithoutTime(ByVal dDate As Date, ByVal StartTag As String, ByVal EndTag As String) As String
            Dim sDate As String
            ' A date without a time parses back at midnight.
            sDate = DateToStringNoTime(dDate)
            Return StartTag & sDate & EndTag
        End Function
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Encloses the time for date dDate, within the specified tag.
        ''' </summary>
        ''' <param name="dDate">Date to encode</param>
        ''' <param name="TagText">Tag to use</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        ''' ----------------------------------------------------------------------------
        Public Function EncloseTime(ByVal dDate As Date, ByVal TagText As String) As String
            EncloseTime = EncloseTime(dDate, _
                CreateOpenTag(TagText), _
                CreateCloseTag(TagText))

        End Function
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Encloses the passed date for later extraction by ExtractTime()
        ''' </summary>
        ''' <param name="dDate">Date to store</param>
        ''' <param name="StartTag">Open tag</param>
        ''' <param name="EndTag">Close tag</param>
        ''' <returns>Enclosed time of the date</returns>
        ''' <remarks></remarks>
        ''' ----------------------------------------------------------------------------
        Public Function EncloseTime(ByVal dDate As Date, ByVal StartTag As String, ByVal EndTag As String) As String
            ' Encloses passed date with format as reqd. by date class
            ' StartTag then DateFormatted then EndTag
            Dim sDate As String
            ' ExtractTime keeps only the time of day from this.
            sDate = TimeToString(dDate)
            Return StartTag & sDate & EndTag

        End Function
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Encloses the date and time of dDate.
        ''' </summary>
        ''' <param name="dDate">Date to encode</param>
        ''' <param name="StartTag">Open tag</param>
        ''' <param name="EndTag">Close tag</param>
        ''' <returns>Encoded string</returns>
        ''' <remarks>	
        ''' Dim dDate As New Date()
        ''' 
        ''' Call XMLex.EncloseDate(dDate,"<Date>","</Date>")</remarks>
        ''' ----------------------------------------------------------------------------
        Public Function EncloseDateWithSeconds(ByVal dDate As Date, ByVal StartTag As String, ByVal EndTag As String) As String

            'Encloses passed dDate with time
            ' StartTag then DateFormatted then EndTag
            Dim sDate As String
            sDate = DateToStringWithTime(dDate)
            Return StartTag & sDate & EndTag

        End Function
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Encloses the boolean bBool in the specified tags.
        ''' </summary>
        ''' <param name="bBool">Boolean to encode</param>
        ''' <param name="TagText">Tag to use</param>
        ''' <returns>Enclosed boolean (&lt;TagText&gt;0 or -1&lt;/TagText&gt;</returns>
        ''' <remarks></remarks>
        ''' ----------------------------------------------------------------------------
        Public Function EncloseBool(ByVal bBool As Boolean, ByVal TagText As String) As String
            EncloseBool = EncloseBool(bBool, _
                            CreateOpenTag(TagText), _
                            CreateCloseTag(TagText))
        End Function
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Encloses a boolean value.
        ''' </summary>
        ''' <param name="bBool">Boolean to encode</param>
        ''' <param name="StartTag"> open tag</param>
        ''' <param name="EndTag">closetag</param>
        ''' <returns>Enclosed string (&lt;TagText&gt;0 or -1&lt;/TagText&gt;</returns>
        ''' <remarks>Extraction can then be performed using xmlex.ExtractBoolean, allowing
        ''' b to be declared as Boolean.</remarks>
        ''' ----------------------------------------------------------------------------
        Public Function EncloseBool(ByVal bBool As Boolean, ByVal StartTag As String, ByVal EndTag As String) As String
            If bBool Then
                ' "-1" is VB's integer value of True, which CBool in ExtractBool turns back into
                ' True.
                Return StartTag + "-1" + EndTag
            Else
                Return StartTag + "0" + EndTag
            End If
        End Function
        Public Function EncloseColour(ByVal Colour As Color, ByVal StartTag As String, ByVal EndTag As String) As String
            ' ToArgb includes alpha, so opaque red (255, 0, 0) is stored as -65536. Color.Empty is
            ' stored as 0 and reads back as FromArgb(0), which is transparent black with IsEmpty
            ' False.
            Return StartTag + CStr(Colour.ToArgb) + EndTag
        End Function
        Public Function EncloseColour(ByVal Colour As Color, ByVal Tag As String) As String
            Return EncloseColour(Colour, CreateOpenTag(Tag), CreateCloseTag(Tag))
        End Function
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Performs basic processing on a string to be wrapped in CDATA, then wraps the
        ''' string in CDATA and in the specified tags.
        ''' </summary>
        ''' <param name="StringToEncode">String, as HTML code, to be CDATA wrapped and 
        ''' enclosed.</param>
        ''' <param name="TagText">Tag to use.</param>
        ''' <returns>CDATAwrapped string, CDATA-processed as necessary.</returns>
        ''' <remarks>This function should be used when encoding raw, webpage HTML code, that uses
        ''' elements/tags in a way that is not XML compliant (e.g. &lt;br&gt; tags, used alone, 
        ''' rather than &amp;lt;br/&amp;gt; (html compliant), which is unnacepatable in an XML
        ''' document.
        '''  This function searches the string for CDATA start(&amp;lt;![CDATA]) and end 
        ''' (]]) tags, and exchanges them for CDATA sanitised versions, if found. This is useful, 
        ''' e.g. when altering strings that have already been enclosed in CDATA.
        ''' Also removes FF characters, if found.</remarks>
        ''' ----------------------------------------------------------------------------
        Public Function EncloseCData(ByVal StringToEncode As String, ByVal TagText As String) As String

            Return EncloseCData(StringToEncode, CreateOpenTag(TagText), CreateCloseTag(TagText))

        End Function
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Performs basic processing on a string to be wrapped in CDATA, then wraps the
        ''' string in CDATA and in the specified tags.
        ''' </summary>
        ''' <param name="StringToEncode">String, as HTML code, to be CDATA wrapped and 
        ''' enclosed.</param>
        ''' <param name="StartTag">Start tag to use.</param>
        ''' <param name="EndTag">Close tag to use</param>
        ''' <returns>CDATAwrapped string, CDATA-processed as necessary.</returns>
        ''' <remarks>This function should be used when encoding raw, webpage HTML code, that uses
        ''' elements/tags in a way that is not XML compliant (e.g. &lt;br&gt; tags, used alone, 
        ''' rather than &amp;lt;br/&amp;gt; (html compliant), which is unnacepatable in an XML
        ''' document.
        '''  This function searches the string for CDATA start(&amp;lt;![CDATA]) and end 
        ''' (]]) tags, and exchanges them for CDATA sanitised versions, if found. This is useful, 
        ''' e.g. when altering strings that have already been enclosed in CDATA.
        ''' Also removes FF characters, if found.</remarks>
        ''' ----------------------------------------------------------------------------
        Public Function EncloseCData(ByVal StringToEncode As String, ByVal StartTag As String, ByVal EndTag As String) As String
            Try

                ' Nothing is written as an empty CDATA section.
                If StringToEncode Is Nothing Then StringToEncode = ""
                ' Nested CDATA markers are renamed so that an inner "]]>" cannot end the outer
                ' section early. ExtractCData returns them in renamed form: "<![CDATA[" becomes
                ' "<!(CDATA(" and "]]>" becomes "))>".
                If StringToEncode.Contains("<![CDATA[") Then
                    StringToEncode = StringToEncode.Replace("<![CDATA[", "<!(CDATA(")
                End If
                If StringToEncode.Contains("]]>") Then
                    StringToEncode = StringToEncode.Replace("]]>", "))>")
                End If
                ' Form feed (12) is removed because XML 1.0 does not allow that control character
                ' in a document.
                StringToEncode = CompatStd.Replace(StringToEncode, ChrW(12), "")
                Return StartTag & "<![CDATA[" & StringToEncode & "]]>" & EndTag
            Catch ex As Exception
                cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
                ' On failure, the text is returned without tags or a CDATA wrapper.
                Return StringToEncode
            End Try
        End Function
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Given tag text, i.e. LORBETO, this function will return &lt;LORBETO&gt;. 
        ''' The string may then held compiled with close tags etc. 
        ''' </summary>
        ''' <param name="TagText">Text to enclose</param>
        ''' <returns>Open tag</returns>
        ''' <remarks></remarks>
        ''' ----------------------------------------------------------------------------
        Public Function CreateOpenTag(ByVal TagText As String) As String
            ' TagText is inserted verbatim with no checks, so "" gives "<>".
            Return "<" + TagText + ">"
        End Function
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Given tag text, i.e. TAGSTRING, this function will return &lt;/TAGSTRING&gt;. 
        ''' The string may then be compiled with open tags etc. 
        ''' </summary>
        ''' <param name="TagText">A tag name</param>
        ''' <returns>Close tag e.g. &lt;/TAGSTRING&gt;</returns>
        ''' <remarks></remarks>
        ''' ----------------------------------------------------------------------------
        Public Function CreateCloseTag(ByVal TagText As String) As String
            Return "</" + TagText + ">"
        End Function
        Public Function EncloseInt(ByVal nNumber As Int32, ByVal TagText As String) As String
            Return EncloseInt(nNumber, CreateOpenTag(TagText), CreateCloseTag(TagText))
        End Function
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Enclose an integer in the specified tags for later extraction by 
        ''' xmlex.ExtractInt()
        ''' </summary>
        ''' <param name="nNumber">Integer to encode</param>
        ''' <param name="StartTag">Open tag to use</param>
        ''' <param name="EndTag">Close tag to use</param>
        ''' <returns>Enclosed integer</returns>
        ''' <remarks></remarks>
        ''' ----------------------------------------------------------------------------
        Public Function EncloseInt(ByVal nNumber As Int32, ByVal StartTag As String, ByVal EndTag As String) As String
            Dim sNumber As String

            ' Int32.ToString has no group separators, and ExtractInt reads it back with CInt.
            sNumber = nNumber.ToString
            Return StartTag & sNumber & EndTag

        End Function
        Public Function EncloseLong(ByVal nNumber As Int64, ByVal TagText As String) As String
            Return EncloseLong(nNumber, CreateOpenTag(TagText), CreateCloseTag(TagText))
        End Function
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Enclose a long in the specified tags for later extraction by 
        ''' xmlex.ExtractLong()
        ''' </summary>
        ''' <param name="nNumber">Long to encode</param>
        ''' <param name="StartTag">Open tag</param>
        ''' <param name="EndTag">Close tag</param>
        ''' <returns>Enclosed Long</returns>
        ''' <remarks></remarks>
        ''' ----------------------------------------------------------------------------
        Public Function EncloseLong(ByVal nNumber As Int64, ByVal StartTag As String, ByVal EndTag As String) As String
            Dim sNumber As String

            sNumber = nNumber.ToString
            Return StartTag & sNumber & EndTag

        End Function
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Enclose the double in the specified tag.
        ''' </summary>
        ''' <param name="nNumber">Number to encode</param>
        ''' <param name="TagText">Tag to use</param>
        ''' <returns>Enclosed number (an xml compliant string) </returns>
        ''' <remarks></remarks>
        ''' ----------------------------------------------------------------------------
        Public Function EncloseFloat(ByVal nNumber As Double, ByVal TagText As String) As String
            Return EncloseFloat(nNumber, CreateOpenTag(TagText), CreateCloseTag(TagText))
        End Function
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Enclose an thousand separator-independent 
        ''' representation of a float to be encoded between 
        ''' specified tags.
        ''' </summary>
        ''' <param name="nNumber">Number</param>
        ''' <param name="StartTag">Open tag</param>
        ''' <param name="EndTag">Close tag</param>
        ''' <returns>Float Value</returns>
        ''' <remarks></remarks>
        ''' ----------------------------------------------------------------------------
        Public Function EncloseFloat(ByVal nNumber As Double, ByVal StartTag As String, ByVal EndTag As String) As String
            Dim sNumber As String

            sNumber = nNumber.ToString
            'Always use full stop as a decimal separator for strings
            Dim strFloat As String = StartTag & sNumber & EndTag
            'We don't want the thousand separators either - 12.345.678 could be interpreted in 2 ways...
            'If the thousand separators active then comma = thousand separator
            If CommaThousandSeparator() Then
                ' Under this flag, every ',' in the whole string is written as '.'.
                ' Double.ToString uses the culture's decimal mark and no group separators, so in a
                ' culture where 1234.5 prints as "1234,5" the stored text is "1234.5".
                strFloat = strFloat.Replace(",", ".")
            End If
            Return strFloat

        End Function
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Enclose the string strData with the name tag Tagtext
        ''' </summary>
        ''' <param name="strData">String to enclose</param>
        ''' <param name="TagText">Tag to use</param>
        ''' <returns>Enclosed string</returns>
        ''' <remarks></remarks>
        ''' ----------------------------------------------------------------------------
        Public Function Enclose(ByVal strData As String, ByVal TagText As String) As String
            'Encloses the passed string (strData) with the specified tags
            Return Enclose(strData, _
                CreateOpenTag(TagText), _
                CreateCloseTag(TagText))
        End Function
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Encloses a string with the specified tags
        ''' </summary>
        ''' <param name="strData">Data to encode</param>
        ''' <param name="StartTag">open tag</param>
        ''' <param name="EndTag">Close tag</param>
        ''' <returns>Enclosed string</returns>
        ''' <remarks></remarks>
        ''' ----------------------------------------------------------------------------
        Public Function Enclose(ByVal strData As String, ByVal StartTag As String, ByVal EndTag As String) As String
            ' Unencoded, like EncloseRTF. ExtractString would still decode any "%hh" or "&#h;" in
            ' the content.
            Return StartTag + strData + EndTag
        End Function
        Public Function EncloseBase64(ByVal strData As String, ByVal StartTag As String, ByVal EndTag As String, ByVal Unicode As Boolean) As String
            'Mime64 encodes and encloses the passed string strData to be stored/extracted using
            ' ExtractBase64
            Return StartTag + EncodeMime64String(strData, Unicode) + EndTag
        End Function
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Encodes a base64 string.
        ''' </summary>
        ''' <param name="strData">Data to encode</param>
        ''' <param name="TagText">Tag To use</param>
        ''' <param name="Dummy">Set to 1, as used in other instances of encodebase64</param>
        ''' <returns>Base64 encoded string</returns>
        ''' <remarks></remarks>
        ''' ----------------------------------------------------------------------------
        Public Function EncloseBase64(ByVal strData As String, _
                ByVal TagText As String, ByVal Dummy As String) As String
            'Mime64 encodes and encloses the passed string strData with
            ' Unicode=True, or 1.
            Dim bUnicode As Boolean = True
            ' Dummy is never read, and the data is always UTF-8 encoded.
            Return CreateOpenTag(TagText) + EncodeMime64String(strData, bUnicode) + CreateCloseTag(TagText)
        End Function
        Public Function EncloseBase64(ByVal strData As String, ByVal TagText As String, ByVal Unicode As Boolean) As String
            'Mime64 encodes and encloses the passed string strData in TagText
            ' creating open and close tags automatically
            Return CreateOpenTag(TagText) + EncodeMime64String(strData, Unicode) + CreateCloseTag(TagText)
        End Function
        Public Function ExtractInt(ByVal strData As String, ByVal TagText As String) As Int32
            Return ExtractInt(strData, _
                CreateOpenTag(TagText), _
                CreateCloseTag(TagText))
        End Function
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Extracts an integer from within the specified tags.
        ''' </summary>
        ''' <param name="strData">XML code to extract from</param>
        ''' <param name="StartTag">Open tag</param>
        ''' <param name="EndTag">Close tag</param>
        ''' <returns>Integer</returns>
        ''' <remarks></remarks>
        ''' ----------------------------------------------------------------------------
        Public Function ExtractInt(ByVal strData As String, ByVal StartTag As String, ByVal EndTag As String) As Int32
            Dim strNum As String = ExtractFromTags(strData, StartTag, EndTag, False)
            Try
                ' Empty returns 0 without reporting, so 0 covers a missing tag, an empty element,
                ' bad text and a real 0.
                If strNum.Length = 0 Then
                    Return 0
                End If

                ' CInt parses in the current culture and rounds to even, so "2.5" gives 2 and
                ' "3.5" gives 4. Overflow or bad text is reported to cLog and gives 0.
                ExtractInt = CInt(strNum)
            Catch ex As Exception
                cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
                ExtractInt = 0
            End Try
        End Function
        Public Function ExtractLong(ByVal strData As String, ByVal TagText As String) As Int64
            Return ExtractLong(strData, _
                CreateOpenTag(TagText), _
                CreateCloseTag(TagText))
        End Function
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Extracts a long from within the specified tags.
        ''' </summary>
        ''' <param name="strData">XML code</param>
        ''' <param name="StartTag">Open tag</param>
        ''' <param name="EndTag">Close tag</param>
        ''' <returns>Long</returns>
        ''' <remarks></remarks>
        ''' ----------------------------------------------------------------------------
        Public Function ExtractLong(ByVal strData As String, ByVal StartTag As String, ByVal EndTag As String) As Int64
            Dim strNum As String = ExtractFromTags(strData, StartTag, EndTag, False)
            ' Same rules as ExtractInt, using the Int64 range through CLng.
            If strNum.Length = 0 Then
                Return 0
            Else
                Try
                    Return CLng(strNum)
                Catch ex As Exception
                    cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
                    Return 0
                End Try
            End If
        End Function
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Extracts a colour that was stored using xmlex.EncloseColour() from within
        ''' the specified tags.
        ''' </summary>
        ''' <param name="strData">XML code to extract from</param>
        ''' <param name="StartTag">Open tag</param>
        ''' <param name="EndTag">Close tag</param>
        ''' <returns>Color Structure</returns>
        ''' <remarks></remarks>
        ''' ----------------------------------------------------------------------------
        Public Function ExtractColour(ByVal strData As String, ByVal StartTag As String, ByVal EndTag As String) As Color
            Try
                Dim strINT As String = ExtractFromTags(strData, StartTag, EndTag, False)
                If CompatStd.IsNumeric(strINT) Then
                    ' FromArgb(Int32) restores alpha along with RGB. Non-numeric or missing
                    ' content gives Color.Empty.
                    Return Color.FromArgb(CInt(strINT))
                Else
                    Return Color.Empty
                End If
            Catch ex As Exception
                Return Color.Empty
            End Try
        End Function

        Public Function ContainsTag(ByVal strData As String, ByVal TagString As String) As Boolean
            ' Text that already starts with "<" is used as it is. Any other text is wrapped as an
            ' open tag.
            If Not TagString.StartsWith("<") Then
                TagString = CreateOpenTag(TagString)
            End If

            ' Only the complete open tag is searched for. "<Item>" does not match "<Item id=1>",
            ' and a match inside a comment still counts.
            If strData.IndexOf(TagString, StringComparison.CurrentCultureIgnoreCase) >= 0 Then
                Return True
            Else
                Return False
            End If
        End Function

        Public Function ExtractColour(ByVal strData As String, ByVal Tag As String) As Color
            Return ExtractColour(strData, CreateOpenTag(Tag), CreateCloseTag(Tag))
        End Function
        Public Function ExtractCData(ByVal strData As String, ByVal TagText As String) As String
            'Converts any CDATA's in the extracted section to the strings they would be if html-encoded
            ' as html code in a cdata section would not be. See EncloseCData
            Return ExtractCData(strData, _
                CreateOpenTag(TagText), _
                CreateCloseTag(TagText))
        End Function

        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' 'Converts any CDATA's in the extracted section to the strings they would be if html-encoded
        '''as html code in a cdata section would not be. See EncloseCData
        ''' </summary>
        ''' <param name="strData">XML code to extract from</param>
        ''' <param name="StartTag">Open tag</param>
        ''' <param name="EndTag">Close tag</param>
        ''' <returns>String</returns>
        ''' <remarks></remarks>
        ''' ----------------------------------------------------------------------------
        Public Function ExtractCData(ByVal strData As String, ByVal StartTag As String, ByVal EndTag As String) As String
            ' The content comes back raw. It is not HtmlDecoded, and markers renamed by
            ' EncloseCData are not restored.
            Try
                'Extracts tags and sets them to readable as is (no html-encoding here)
                ExtractCData = ExtractFromTags(strData, _
                                 StartTag & "<![CDATA[", _
                                 "]]>" & EndTag, _
                                 False)
                ' The fallback runs only when no CDATA marker follows the start tag directly, yet
                ' the start tag exists. Plain content is then returned. An empty CDATA section
                ' still returns "".
                If ExtractCData.Length = 0 AndAlso Not strData.Contains(StartTag & "<![CDATA[") AndAlso strData.Contains(StartTag) Then
                    'We have that the string is wrongly eclosed, but it is not CDATA-enclosed.
                    ExtractCData = ExtractFromTags(strData, StartTag, EndTag, False)
                End If
            Catch ex As Exception
                ExtractCData = ""
                cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try
        End Function
        Public Function ExtractFloat(ByVal strData As String, ByVal TagText As String) As Double
            Return ExtractFloat(strData, _
                CreateOpenTag(TagText), _
                CreateCloseTag(TagText))
        End Function
        Public Function ExtractFloat(ByVal strData As String, ByVal StartTag As String, ByVal EndTag As String) As Double
            Try

                Dim strFloat As String = ExtractFromTags(strData, StartTag, EndTag, False)
                ' Empty or whitespace-only content returns 0. So do a missing tag and unparseable
                ' text, which is reported to cLog.
                If strFloat.Trim = "" Then
                    Return 0
                Else
                    ' This is the inverse of EncloseFloat under the same flag: "1234.5" becomes
                    ' "1234,5" before CDbl parses it in the current culture. Writer and reader
                    ' must agree on the flag.
                    If CommaThousandSeparator() Then
                        'Comma is used as the decimal separator here
                        Return CDbl(strFloat.Replace(".", ","))
                    Else
                        Return CDbl(strFloat)
                    End If
                End If
            Catch ex As Exception
                cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
                Return 0
            End Try
        End Function
        Public Function ExtractBool(ByVal strData As String, ByVal TagText As String) As Boolean
            Return ExtractBool(strData, _
                CreateOpenTag(TagText), _
                CreateCloseTag(TagText))
        End Function
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Extracts a boolean value that was enclosed using xmlex.encloseboolean from
        ''' between the specified tags.
        ''' </summary>
        ''' <param name="strData">XML code to extract from</param>
        ''' <param name="StartTag">Open tag</param>
        ''' <param name="EndTag">Close tag</param>
        ''' <returns>Boolean</returns>
        ''' <remarks></remarks>
        ''' ----------------------------------------------------------------------------
        Public Function ExtractBool(ByVal strData As String, ByVal StartTag As String, ByVal EndTag As String) As Boolean
            ' A missing or empty tag gives False.
            Dim Exported As Boolean = False
            Try
                Dim strBool As String = ExtractBetweenTags(strData, StartTag, EndTag)
                If strBool.Length > 0 Then
                    ' CBool reads "-1" as True and "0" as False. It also accepts "True" or
                    ' "False", and treats any other non-zero number as True. Other text is
                    ' reported to cLog and gives False.
                    Exported = CBool(strBool) 'True = -1 False = 0
                End If
            Catch ex As Exception
                cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try
            Return Exported
        End Function
        Public Function ExtractBoolean(ByVal strData As String, ByVal TagText As String) As Boolean
            Return ExtractBool(strData, _
                CreateOpenTag(TagText), _
                CreateCloseTag(TagText))
        End Function
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Extracts a boolean value that was enclosed using xmlex.encloseboolean from
        ''' between the specified tags.
        ''' </summary>
        ''' <param name="strData">XML code to extract from</param>
        ''' <param name="StartTag">Open tag</param>
        ''' <param name="EndTag">Close tag</param>
        ''' <returns>Boolean</returns>
        ''' <remarks></remarks>
        ''' ----------------------------------------------------------------------------
        Public Function ExtractBoolean(ByVal strData As String, ByVal StartTag As String, ByVal EndTag As String) As Boolean
            Return ExtractBool(strData, StartTag, EndTag)
        End Function
        Public Function ExtractTimeSpan(ByVal strData As String, ByVal TagText As String) As TimeSpan
            Return ExtractTimeSpan(strData, _
                CreateOpenTag(TagText), _
                CreateCloseTag(TagText))
        End Function
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Extracts a time span stored as ticks from the 
        ''' specified tags.
        ''' </summary>
        ''' <param name="strData">XML code to extract from</param>
        ''' <param name="StartTag">open tag</param>
        ''' <param name="EndTag">close tag</param>
        ''' <returns>TimeSpan</returns>
        ''' <remarks></remarks>
        ''' ----------------------------------------------------------------------------
        Public Function ExtractTimeSpan(ByVal strData As String, ByVal StartTag As String, ByVal EndTag As String) As TimeSpan

            Dim tsTimeSpan As TimeSpan

            Try

                ' Content is in ticks of 100 ns, so "600000000" is one minute. Empty or missing
                ' content makes CLng throw, and TimeSpan.Zero is returned after reporting to cLog.
                Dim ticks As Long = CLng(ExtractBetweenTags(strData, StartTag, EndTag))
                tsTimeSpan = New TimeSpan(ticks)
            Catch ex As Exception
                cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try
            Return tsTimeSpan

        End Function
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Extracts the date from the string enclosed with xmlex.encloseDate(), 
        ''' stored between the specified tags.
        ''' </summary>
        ''' <param name="strData">XML Data</param>
        ''' <param name="TagText">Tag Text</param>
        ''' <returns>Date</returns>
        ''' <remarks></remarks>
        ''' ----------------------------------------------------------------------------
        Public Function ExtractDate(ByVal strData As String, ByVal TagText As String) As Date
            Return ExtractDate(strData, _
                CreateOpenTag(TagText), _
                CreateCloseTag(TagText))
        End Function
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Extracts the date from the string enclosed with xmlex.encloseDate(), 
        ''' stored between the specified tags.
        ''' </summary>
        ''' <param name="strData">XML code to extract from </param>
        ''' <param name="StartTag">open tag</param>
        ''' <param name="EndTag">close tag</param>
        ''' <returns>Date</returns>
        ''' <remarks>	
        ''' Given XML code and the same open and close tags as used to enclose as in the 
        ''' example given for xmlex.encloseDate():
        ''' Dim dDate As New Date()
        ''' dDate = XMLex.ExtractDate("<DATE>","</DATE>")
        ''' Note: If the data within the tags is not a valid date format, the function 
        ''' returns a date of zero ticks.
        ''' </remarks>	
        ''' ----------------------------------------------------------------------------
        Public Function ExtractDate(ByVal strData As String, ByVal StartTag As String, ByVal EndTag As String) As Date
            'Extracts a date representation (as encoded by EncloseDateWithTime)
            Dim dOut As Date

            ' Date(0) is 1 January 0001 00:00, which is returned for unparseable or missing
            ' content.
            Dim dDefault As New Date(0)
            Try
                ' TryParse uses the current culture, so the text written by DateToString must
                ' parse under the reader's culture.
                If Date.TryParse(ExtractBetweenTags(strData, StartTag, EndTag), dOut) Then
                    Return dOut
                Else
                    Return dDefault
                End If
            Catch ex As Exception
                cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
                Return dDefault
            End Try
        End Function
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Extracts the time from a string enclosed with encloseTime(), from the 
        ''' specified tags.
        ''' </summary>
        ''' <param name="strData">XML code to extract from</param>
        ''' <param name="TagText">Tag</param>
        ''' <returns>DateTime</returns>
        ''' <remarks></remarks>
        ''' ----------------------------------------------------------------------------
        Public Function ExtractTime(ByVal strData As String, ByVal TagText As String) As Date
            Return ExtractTime(strData, _
                CreateOpenTag(TagText), _
                CreateCloseTag(TagText))
        End Function
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Extracts the time from a string enclosed with encloseTime(), from the 
        ''' specified tags.
        ''' </summary>
        ''' <param name="strData">XML code to extract from</param>
        ''' <param name="StartTag">Open tag</param>
        ''' <param name="EndTag">Close tag</param>
        ''' <returns>DateTime</returns>
        ''' <remarks></remarks>
        ''' ----------------------------------------------------------------------------
        Public Function ExtractTime(ByVal strData As String, ByVal StartTag As String, ByVal EndTag As String) As Date
            Dim ts As New Date()

            Try
                If Date.TryParse(ExtractBetweenTags(strData, StartTag, EndTag), ts) Then
                    ' Only the time of day is kept, on 1 January 0001. "14:30:00" gives 0001-01-01
                    ' 14:30:00. A failed parse returns the same zero date without reporting.
                    ts = New Date(ts.TimeOfDay.Ticks)
                End If
            Catch ex As Exception
                ts = New Date(0)
            End Try

            Return ts
        End Function
        Public Function ExtractString(ByVal strData As String, ByVal TagText As String) As String
            Return ExtractString(strData, _
                CreateOpenTag(TagText), _
                CreateCloseTag(TagText))
        End Function
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Extracts a string from within the specified tags
        ''' </summary>
        ''' <param name="strData">XML code to extract from</param>
        ''' <param name="StartTag">Open tag</param>
        ''' <param name="EndTag">Close Tag</param>
        ''' <returns>String</returns>
        ''' <remarks>This string is examined for %xx codes representing #d, which are 
        ''' transalted into Unicode. This is used by xmlex.htmlencode/htmldcode as a 
        ''' means of encoding reserved characters such as &lt;, &gt;, ?, ., /, ...</remarks>
        ''' ----------------------------------------------------------------------------
        Public Function ExtractString(ByVal strData As String, ByVal StartTag As String, ByVal EndTag As String) As String
            Try
                ' Decodes what EncloseString wrote. Raw text containing "%41" comes back as "A".
                Return HtmlDecode(ExtractBetweenTags(strData, StartTag, EndTag))
            Catch ex As Exception

                cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
                Return ""
            End Try

        End Function

        ''' <summary>
        ''' Returns the first element named ChildTag that sits directly inside the first element
        ''' named ParentTag, including the child's own tags. Deeper elements with the same name are
        ''' ignored. Example: for
        ''' "&lt;p&gt;&lt;a&gt;&lt;c&gt;1&lt;/c&gt;&lt;/a&gt;&lt;c&gt;2&lt;/c&gt;&lt;/p&gt;" with
        ''' ParentTag "p" and ChildTag "c", the result is "&lt;c&gt;2&lt;/c&gt;".
        ''' </summary>
        Public Function ExtractDirectChildBlock(ByVal XMLData As String, ByVal ParentTag As String, ByVal ChildTag As String) As String
            Try
                ' Extract the section corresponding to a particular parent tag
                ' Then return the first instance of the child tag
                If ParentTag.Length = 0 Or ChildTag.Length = 0 Then
                    Return XMLData
                End If

                ' The "\b" after the escaped name stops "<Item" from matching "<Items>", but still
                ' allows attributes, as in "<Item id=1>". The first such open tag anywhere in the
                ' text is taken, whatever its depth.
                Dim parentMatch As Match = Regex.Match(XMLData, ("<" & Regex.Escape(ParentTag) & "\b[^>]*>"), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                If parentMatch.Success = False Then
                    Return ""
                End If

                Dim scanStart As Integer = parentMatch.Index + parentMatch.Length
                ' depth counts the elements open since the parent's open tag, so depth 1 means
                ' "directly inside the parent".
                Dim depth As Integer = 1
                Dim p As Integer = scanStart

                While p < XMLData.Length

                    ' Comments, CDATA sections and processing instructions are stepped over whole,
                    ' so any '<' or '>' inside them is never read as a tag. If one of them has no
                    ' terminator, the result is "".
                    If p + 4 <= XMLData.Length AndAlso String.CompareOrdinal(XMLData, p, "<!--", 0, 4) = 0 Then
                        Dim e2 As Integer = XMLData.IndexOf("-->", p + 4, StringComparison.Ordinal)
                        If e2 < 0 Then Return ""
                        p = e2 + 3
                        Continue While
                    End If

                    If p + 9 <= XMLData.Length AndAlso String.CompareOrdinal(XMLData, p, "<![CDATA[", 0, 9) = 0 Then
                        Dim e2 As Integer = XMLData.IndexOf("]]>", p + 9, StringComparison.Ordinal)
                        If e2 < 0 Then Return ""
                        p = e2 + 3
                        Continue While
                    End If

                    If p + 2 <= XMLData.Length AndAlso String.CompareOrdinal(XMLData, p, "<?", 0, 2) = 0 Then
                        Dim e2 As Integer = XMLData.IndexOf("?>", p + 2, StringComparison.Ordinal)
                        If e2 < 0 Then Return ""
                        p = e2 + 2
                        Continue While
                    End If

                    ' Text between tags is skipped one character at a time. Only '<' starts tag
                    ' handling.
                    If XMLData(p) <> "<"c Then
                        p += 1
                        Continue While
                    End If

                    ' A tag is taken to run from '<' to the first '>' after it.
                    Dim tagEnd As Integer = XMLData.IndexOf(">"c, p + 1)
                    If tagEnd < 0 Then Return ""

                    Dim tagText As String = XMLData.Substring(p, (tagEnd - p) + 1).Trim

                    ' Close tags are only counted. Their names are not compared with the open
                    ' tags.
                    If tagText.StartsWith("</", StringComparison.Ordinal) Then
                        depth -= 1
                        ' Depth 0 means the parent closed before any direct child matched, so the
                        ' child is absent.
                        If depth = 0 Then Return ""
                        p = tagEnd + 1
                        Continue While
                    End If

                    ' A self-closing tag opens and closes at once, so it never changes depth.
                    Dim isSelfClose As Boolean = tagText.EndsWith("/>", StringComparison.Ordinal)

                    ' Only tags at depth 1 are tested, which restricts matches to direct children.
                    ' The test is case-insensitive and uses the same "\b" name rule as the parent.
                    If depth = 1 AndAlso Regex.IsMatch(tagText, ("^<" & Regex.Escape(ChildTag) & "\b"), RegexOptions.IgnoreCase) Then
                        Dim childStart As Integer = p

                        If isSelfClose Then
                            ' A self-closing child is returned as its own tag, for example "<c/>".
                            Return XMLData.Substring(childStart, (tagEnd - childStart) + 1)
                        End If

                        ' childDepth counts every element opened inside the child, whatever its
                        ' name. The child ends at the close tag that brings the count back to 0.
                        Dim childDepth As Integer = 1
                        Dim q As Integer = tagEnd + 1

                        While q < XMLData.Length

                            If q + 4 <= XMLData.Length AndAlso String.CompareOrdinal(XMLData, q, "<!--", 0, 4) = 0 Then
                                Dim e2 As Integer = XMLData.IndexOf("-->", q + 4, StringComparison.Ordinal)
                                If e2 < 0 Then Return ""
                                q = e2 + 3
                                Continue While
                            End If

                            If q + 9 <= XMLData.Length AndAlso String.CompareOrdinal(XMLData, q, "<![CDATA[", 0, 9) = 0 Then
                                Dim e2 As Integer = XMLData.IndexOf("]]>", q + 9, StringComparison.Ordinal)
                                If e2 < 0 Then Return ""
                                q = e2 + 3
                                Continue While
                            End If

                            If XMLData(q) <> "<"c Then
                                q += 1
                                Continue While
                            End If

                            Dim t As Integer = XMLData.IndexOf(">"c, q + 1)
                            If t < 0 Then Return ""

                            Dim txt As String = XMLData.Substring(q, (t - q) + 1).Trim

                            If txt.StartsWith("</", StringComparison.Ordinal) Then
                                childDepth -= 1
                                If childDepth = 0 Then
                                    ' The slice runs from the child's '<' to the '>' of its
                                    ' matching close tag, so both tags are included.
                                    Return XMLData.Substring(childStart, (t - childStart) + 1)
                                End If
                            ElseIf Not txt.EndsWith("/>", StringComparison.Ordinal) Then
                                ' Any other tag that is not self-closing opens one more level
                                ' inside the child.
                                childDepth += 1
                            End If

                            q = t + 1
                        End While

                        ' The child opened but never closed before the end of the text.
                        Return ""
                    End If

                    If Not isSelfClose Then
                        ' Non-matching open tags at any depth push depth up, so their contents are
                        ' not searched for the child.
                        depth += 1
                    End If

                    p = tagEnd + 1
                End While

                Return ""
            Catch ex As Exception
                'Funny string or something
                cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Reverses HtmlEncode. "%hh" takes exactly two hex digits, and "&amp;#h...;" takes hex
        ''' digits up to the first ';'. Any text that was not encoded passes through as it is.
        ''' </summary>
        Public Function HtmlDecode(ByVal StringToDecode As String) As String
            Dim sTranslation As New Text.StringBuilder
            Dim sCurrent As String = ""
            Dim sCode As String = ""
            Dim lenString As Integer
            Dim nCharCode As String = ""

            ' VB's "=" treats Nothing as "", so Nothing also returns "".
            If StringToDecode = "" Then Return ""
            lenString = StringToDecode.Length


            Dim i As Integer = 0
            While i < lenString
                'Check each character until end of string
                sCurrent = StringToDecode.Chars(i)
                Select Case sCurrent
                    Case "a" To "z", "A" To "Z", "0" To "9", ":", ".", ",", "?"
                        ' Is a 'safe' character. Doesn't have to be encoded
                        sTranslation.Append(sCurrent)
                        i += 1
                        'always perform a controlled incrementation of i
                        'so as to avoid 'skipping' a potential & sign
                    Case "%"
                        'html encoded character - translate & add
                        If StringToDecode.Length > (i + 2) Then
                            sCode = StringToDecode.Chars(i + 1) & StringToDecode.Chars(i + 2)
                            nCharCode = Convert.ToChar(CInt("&H" & sCode))
                            sTranslation.Append(nCharCode)
                            i += 3
                        Else
                            'Next two chars dont exist!
                            sTranslation.Append(sCurrent)
                            i += 1
                        End If

                    Case "&"
                        'Check for CDataSections
                        If StringToDecode.Length > i + 1 Then
                            If StringToDecode.Chars(i + 1) = "#" Then
                                Dim decoded As Boolean = False
                                Try

                                    ' The code ends at the first ';' after the '&'. If that text
                                    ' is not hex, or does not fit a Char, the exception is
                                    ' swallowed and the '&' is copied literally.
                                    Dim ending As Integer = StringToDecode.IndexOf(";"c, i + 1)
                                    If ending > 0 Then
                                        sCode = StringToDecode.Substring(i + 2, (ending - i - 2))
                                        nCharCode = Convert.ToChar(CInt("&H" & sCode))
                                        sTranslation.Append(nCharCode)
                                        ' The index moves past "&#", the digits and ';'. Example:
                                        ' "&#3a9;" has the 3-character code "3a9", so i advances
                                        ' by 6.
                                        i = i + CInt(CompatStd.Len(sCode)) + 3
                                        decoded = True
                                    End If
                                Catch ex As Exception
                                    'Not an encoded %hhhh
                                End Try
                                ' Not a valid entity, so only the '&' is consumed and decoding
                                ' resumes at the next character.
                                If Not decoded Then
                                    sTranslation.Append(sCurrent)
                                    i += 1
                                End If

                            Else
                                sTranslation.Append(sCurrent)
                                i += 1
                            End If
                        Else
                            sTranslation.Append(sCurrent)
                            i += 1
                        End If
                        'Some encodings here - check value of next char
                        ' If #, then it is the start of an encoding
                        ' Else cDATA - append the & + i += 1 to continue as usual.
                    Case Else
                        sTranslation.Append(sCurrent)
                        i += 1
                End Select
            End While

            Return sTranslation.ToString
        End Function
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' HTML-encodes a character array (string) (uses unicode for non-safe characters)
        ''' as hex in the form "%hh" of "&amp;#hh;". 
        ''' Characters left as they are: [a-z][A-Z][0-9] : . , ?
        ''' </summary>
        ''' <param name="StringToEncode">String to encode</param>
        ''' <returns>Encoded string</returns>
        ''' <remarks></remarks>
        ''' ----------------------------------------------------------------------------
        Public Function HtmlEncode(ByVal StringToEncode As String) As String

            'Encode a string as HTML - any chr less than hex 100 is %hh, then &#hhh;
            Dim sTranslation As New Text.StringBuilder
            Dim sCurrent As Char
            Dim nCharCode As Integer
            Dim sCode As String = ""

            If StringToEncode Is Nothing Then Return ""

            Try
                ' Encoding works per UTF-16 code unit. A character outside the BMP, such as
                ' U+1F600, is written as two entities, "&#d83d;&#de00;". The decoder turns each
                ' entity back into one unit, which restores the pair.
                For i As Integer = 0 To StringToEncode.Length - 1
                    sCurrent = StringToEncode.Chars(i)

                    ' Allow direct translations of some characters

                    Select Case sCurrent
                        ' This set of characters passed through unchanged must stay identical to
                        ' the one HtmlDecode accepts. Every other character is escaped, including
                        ' space, '&', '%', '#' and ';'. Encoded output therefore never holds a
                        ' literal '&' or '%' except as the start of an escape, which keeps
                        ' decoding unambiguous.
                        Case "a"c To "z"c, "A"c To "Z"c, "0"c To "9"c, ":"c, "."c, ","c, "?"c
                            ' this is an easy way to avoid encoding these characters!!
                            sTranslation.Append(sCurrent)

                        Case Else
                            nCharCode = Convert.ToInt32(sCurrent)

                            ' Codes below 16 are padded to two hex digits because HtmlDecode
                            ' always reads exactly two digits after '%'. Example: line feed (10)
                            ' becomes "%0a", space becomes "%20" and '<' becomes "%3c".
                            If nCharCode < 16 Then
                                sCode = "%0" & Convert.ToString(nCharCode, 16)
                            ElseIf nCharCode < 256 Then
                                sCode = "%" & Convert.ToString(nCharCode, 16)
                            Else
                                ' Codes of 256 and above use "&#hex;" with as many digits as
                                ' needed. Example: 937 becomes "&#3a9;". The number is
                                ' hexadecimal, not the decimal form usual in HTML, and HtmlDecode
                                ' reads it back as hex.
                                sCode = "&#" & Convert.ToString(nCharCode, 16) & ";"
                            End If

                            sTranslation.Append(sCode)
                    End Select
                Next
            Catch
                'Do nothing, maybe we got an unexpected character at the end?
            End Try
            Return sTranslation.ToString

        End Function
        Public Function ExtractBase64(ByVal strData As String, ByVal StartTag As String, ByVal EndTag As String) As Byte()
            Try
                Return DecodeMime64String(ExtractBetweenTags(strData, StartTag, EndTag))
            Catch ex As Exception
                ' Failure gives one zero byte and is not reported to cLog, unlike the TagText
                ' overload.
                Return New Byte(0) {}
            End Try

        End Function
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Extracts an Mime64-encoded array as an array of Bytes.
        ''' </summary>
        ''' <param name="strData">XML code to extract from</param>
        ''' <param name="TagText">Tag to use</param>
        ''' <returns>Byte array</returns>
        ''' <remarks></remarks>
        ''' ----------------------------------------------------------------------------
        Public Function ExtractBase64(ByVal strData As String, ByVal TagText As String) As Byte()

            Dim sEndTag As String
            Dim sStartTag As String

            sStartTag = CreateOpenTag(TagText)
            sEndTag = CreateCloseTag(TagText)

            Try
                Return DecodeMime64String(ExtractBetweenTags(strData, sStartTag, sEndTag))
            Catch ex As Exception
                ' A one-element array holding a zero byte, matching the other failure returns.
                Dim x(0) As Byte
                cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
                Return x
            End Try

        End Function
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Returns a string array from XML code that follows a specific form, similar to:
        ''' &lt;Tag&gt;&lt;Element/&gt;&lt;Element/&gt;&lt;/Tag&gt;
        ''' The tag names in Elements are variable, and indictate the presence of a new element in the array.
        ''' </summary>
        ''' <param name="XMLData">XMLData to extract from</param>
        ''' <param name="ElementCloseTag">Tag used as a close tag for an element in the
        ''' form &lt;Element&gt; &lt;/Element&gt; - set to vbCrFLF if the element
        ''' close tag is vbCRlF, as in the example above.</param>
        ''' <returns>String Array containing strings from between the tags
        ''' (ignoring the tags themselves)</returns>
        ''' <remarks></remarks>
        ''' ----------------------------------------------------------------------------
        Public Function ExtractXMLArray(ByVal XMLData As String, ByVal ElementCloseTag As String) As String()
            'Called to extract an array from XML code as:
            ' <tag><CloseTagText/><CloseTagText/><CloseTagText/></tag>
            'The text between tags in each array element must be any other type of XML tag.
            ' The array will be built up of all data between the CloseTextTags
            Dim strData(0) As String

            Try
                ' MySplit replaces strData. If it throws, the one element is the whole input.
                MySplit(XMLData, ElementCloseTag, strData)
                Return strData
            Catch ex As Exception
                cLog.AddAction(ex.ToString, System.Reflection.MethodBase.GetCurrentMethod)
                strData(0) = XMLData
                Return strData
            End Try
        End Function
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Used to extract XML arrays from interrior XML code if only one ParentElement type
        ''' is present; the ParentElement type being xmlopentag ... xmlclosetag.
        ''' see xmlex.extractXMLArray(XMLData as string, ByVal CloseTagElementText as string) 
        ''' for use on interior XML Code
        ''' </summary>
        ''' <param name="XMLData">XMLData</param>
        ''' <paramref name="XMLOpenTag">Open tag for extraction</paramref>
        ''' <param name="XMLCloseTag">Close tag for extraction </param>
        ''' <param name="ElementCloseTag">Close tag for elements, as tags are (likely) incomplete</param>
        ''' <returns>String array containing values of the interior tags</returns>
        ''' <remarks>
        ''' Looks like 
        ''' &lt;XMLopentag&gt;&lt;tag&gt;&lt;tag/&gt;&lt;tag/&gt;&lt;/XMLclosetag&gt;.
        ''' xmlopen/closetag denote the XML tag surrounding the string.
        ''' </remarks>
        ''' ----------------------------------------------------------------------------
        Public Function ExtractXMLArray(ByVal XMLData As String, ByVal XMLOpenTag As String, ByVal XMLCloseTag As String, ByVal ElementCloseTag As String) As String()
            Dim strData(0) As String

            Try
                ' ExtractWithTags keeps the wrapper tags, so they end up in the first and last
                ' parts. Example: "<L><i/><i/></L>" with "<i/>" gives "<L><i/>", "<i/>" and
                ' "</L>".
                XMLData = ExtractWithTags(XMLData, XMLOpenTag, XMLCloseTag)
                ' A missing wrapper gives a single "" element, whereas empty input to MySplit
                ' gives a zero-length array.
                If XMLData = "" Then
                    strData(0) = ""
                    Return strData
                End If
                ' This overload replaces strData. On failure, the array keeps its unset first
                ' element.
                ExtractXMLArray(XMLData, ElementCloseTag, strData)
                Return strData
            Catch ex As Exception
                cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
                strData(0) = XMLData
                Return strData
            End Try


        End Function
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Used to extract XML arrays from interrior XML code if only one ParentElement type
        ''' is present; the ParentElement type being xmlopentag ... xmlclosetag.
        ''' </summary>
        ''' <param name="XMLData">XML Data</param>
        ''' <paramref name="XMLOpenTag">Open tag for extraction</paramref>
        ''' <param name="XMLCloseTag">Close tag for extraction </param>
        ''' <param name="ElementCloseTag">Close tag for elements, as tags are incomplete</param>
        ''' <param name="DataArray">String array to be populated</param>
        ''' <returns>True if successful</returns>
        ''' <remarks>Looks like &lt;XMLopentag&gt;&lt;tag&gt;&lt;tag/&gt;&lt;tag/&gt;&lt;/XMLclosetag&gt;.
        ''' xmlopen/closetag denote the XML tag surrounding the string.</remarks>
        ''' ----------------------------------------------------------------------------
        Public Function ExtractXMLArray(ByVal XMLData As String, ByVal XMLOpenTag As String, ByVal XMLCloseTag As String, ByVal ElementCloseTag As String, ByRef DataArray() As String) As Boolean
            Dim OK As Boolean = False
            Try
                XMLData = ExtractWithTags(XMLData, XMLOpenTag, XMLCloseTag)

                If XMLData = "" Then
                    ' This needs DataArray to have at least one element, and the function still
                    ' returns False here.
                    DataArray(0) = ""
                    Exit Try
                End If
                ' The wrapped overload replaces DataArray with a new array.
                OK = ExtractXMLArray(XMLData, ElementCloseTag, DataArray)
            Catch ex As Exception
                cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try
            Return OK
        End Function
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Used to extract XML arrays from interrior XML code as
        ''' &lt;CloseElement/&gt;&lt;CloseElement/&gt;.
        ''' </summary>
        ''' <param name="XMLData">XMLData</param>
        ''' <param name="ElementCloseTag">Close tag of element e.g. in element
        ''' &lt;Element/&gt;, a string should be passed that contains "/&gt;"</param>
        ''' <param name="DataArray">Array to be populated</param>
        ''' <returns>True if successful</returns>
        ''' <remarks>Looks like &lt;CloseTagElementText/&gt;&lt;CloseTagElementText/&gt;.
        ''' The data is given back in a ref array, which is replaced by the split result.</remarks>
        ''' ----------------------------------------------------------------------------
        Public Function ExtractXMLArray(ByVal XMLData As String, ByVal ElementCloseTag As String, ByRef DataArray As String()) As Boolean
            Dim OK As Boolean = False
            Try

                OK = MySplit(XMLData, ElementCloseTag, DataArray)

            Catch ex As Exception
                cLog.AddAction(ex.ToString, System.Reflection.MethodBase.GetCurrentMethod)
            End Try
            Return OK
        End Function
        Public Function StripBetweenTagsF(ByVal StringToAlter As String, ByVal TagText As String) As String
            Return cText.StripBetweenTagsF(StringToAlter, _
                cXML.CreateOpenTag(TagText), _
                cXML.CreateCloseTag(TagText))
        End Function
        Public Function StripBetweenTagsF(ByVal StringToAlter As String, ByVal StartTag As String, ByVal EndTag As String) As String
            'Since the simple tags are not to be subst for encoded chrs
            ' no xml verification is reqd.
            Return cText.StripBetweenTagsF(StringToAlter, StartTag, EndTag)

        End Function
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Splits a set of documents and populates a string array.
        ''' </summary>
        ''' <param name="strData">strData as &lt;close tag/&gt;&lt;close tag/&gt;</param>
        ''' <param name="sep">Close tag</param>
        ''' <param name="dataArray">String array (can be dimmed zero</param>
        ''' <returns>True if successful</returns>
        ''' <remarks></remarks>
        ''' ----------------------------------------------------------------------------
        Private Function MySplit(ByVal strData As String, ByVal sep As String, ByRef dataArray() As String) As Boolean
            Try
                If String.IsNullOrEmpty(strData) Then
                    ' Empty or Nothing input gives a zero-length array, not one empty element.
                    dataArray = Array.Empty(Of String)()
                    Return True
                End If

                Dim sepLength As Integer = sep.Length
                Dim startIndex As Integer = 0
                Dim foundIndex As Integer
                ' This is only a capacity estimate. Math.Max avoids a division by zero for a
                ' zero-length sep.
                Dim parts As New List(Of String)(strData.Length \ Math.Max(1, sepLength))

                Do
                    ' The separator search ignores case and uses the current culture. Each part
                    ' keeps its separator at the end, and the text after the last separator
                    ' becomes the final part.
                    foundIndex = strData.IndexOf(sep, startIndex, StringComparison.CurrentCultureIgnoreCase)
                    ' An empty sep splits nothing: the whole text is the one part.
                    If foundIndex = -1 OrElse sepLength = 0 Then
                        parts.Add(strData.Substring(startIndex))
                        Exit Do
                    End If
                    ' Example: "<a/>x<a/>" with sep "<a/>" gives "<a/>", "x<a/>" and "". A
                    ' trailing separator always yields an empty last part.
                    parts.Add(strData.Substring(startIndex, foundIndex - startIndex + sepLength))
                    startIndex = foundIndex + sepLength
                Loop

                dataArray = parts.ToArray()
                Return True
            Catch ex As Exception
                cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
                Return False
            End Try
        End Function

        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Removes double spaces in XML code.
        ''' </summary>
        ''' <param name="StringToClean">XML code</param>
        ''' <returns>Cleaned XML code</returns>
        ''' <remarks></remarks>
        ''' ----------------------------------------------------------------------------
        Public Function RemoveDoubleSpaces(ByVal StringToClean As String) As String
            Try
                ' Only runs of two or more U+0020 spaces are collapsed, so "a   b" becomes "a b".
                ' Tabs and line breaks stay.
                StringToClean = Regex.Replace(StringToClean, _
                    "[ ][ ]+", _
                    " ")
            Catch
            End Try
            Return StringToClean
        End Function


        Public Function DecodeMime64ToArray(ByVal Content As String) As Byte()

            ' Failures return this one-element array holding a zero byte, so callers see Length 1,
            ' not 0.
            Dim bytes() As Byte = New Byte(0) {}

            Try
                bytes = Convert.FromBase64String(New String(Content.ToCharArray()))

                Return bytes

            Catch ex As Exception
                cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try

            Return bytes

        End Function
        Public Function DecodeMime64String(ByVal Content As String) As Byte()
            'added 0.0.3, to test this class's handling of mime64 encoded strings
            'compacitible with Base64 encoded files (raw text files)
            Dim asciiEnc As New System.Text.ASCIIEncoding
            Dim bytes() As Byte

            Try
                Content = Content.Replace(modCompatGlobals.vbCr, "")
                Content = Content.Replace(modCompatGlobals.vbLf, "")

                If Content.Contains("?") Then Content = Content.Substring(0, Content.IndexOf("?"))

                bytes = DecodeMime64ToArray(Content)

                Return bytes

            Catch ex As Exception
                cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
                Return New Byte(0) {}
            End Try
        End Function

        ''' <summary>
        ''' Encodes a string of a lower size than about 5kb.
        ''' </summary>
        ''' <param name="Content">String to encode</param>
        ''' <param name="Unicode">True if string contains &gt; 255 characters</param>
        ''' <returns>Enclosed string</returns>
        ''' <remarks></remarks>
        Public Function EncodeMime64String(ByVal Content As String, ByVal Unicode As Boolean) As String

            Dim bytContent() As Byte
            Try
                EncodeMime64String = ""
                ' Empty content gives "". Nothing fails on Length and is returned unchanged by the
                ' handler.
                If Content.Length = 0 Then Return ""
                If Unicode Then
                    ' The Unicode flag selects UTF-8 bytes, not UTF-16. Decode the bytes from
                    ' ExtractBase64 with UTF-8. "hello" becomes "aGVsbG8=".
                    bytContent = System.Text.Encoding.UTF8.GetBytes(Content)
                Else
                    ' ASCII encoding replaces non-ASCII characters with '?', so "é" does not
                    ' survive the round trip.
                    bytContent = System.Text.Encoding.ASCII.GetBytes(Content)
                End If

                'Convert the bytes to an MIME64 string
                Return Convert.ToBase64String(bytContent)

            Catch ex As Exception
                cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
                ' On failure, the original text is returned unencoded between the tags.
                Return Content
            End Try

        End Function
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Extracts all data between CloseTag and OpenTag in strContent to a collection colResults
        ''' </summary>
        ''' <param name="strContent">Content to search for multiple between same tags extractions.</param>
        ''' <param name="OpenTag">Open tag</param>
        ''' <param name="CloseTag">Close tag</param>
        ''' <param name="colResults">colResults collection to contain values.</param>
        ''' <remarks> Data is extracted starting from the first open tag with the first close tag occuring after it.
        ''' Then between the second open tag occurence and its following close tag and so on.
        ''' This routine is not used by classes in the engine; rather it is shell to aid in processing XML content 
        ''' that can contain multiple occurences of the same tags. </remarks>
        ''' ----------------------------------------------------------------------------
        Public Sub ExtractAllBetween(ByVal strContent As String, ByVal OpenTag As String, ByVal CloseTag As String, ByVal colResults As clsCollection(Of String), ByVal UniqueOnly As Boolean)
            ExtractAllBetween(strContent, OpenTag, CloseTag, colResults, UniqueOnly, False)
        End Sub
        Public Sub ExtractAllBetween(ByVal strContent As String, ByVal OpenTag As String, ByVal CloseTag As String, ByVal colResults As clsCollection(Of String), ByVal UniqueOnly As Boolean, ByVal IncludeTagText As Boolean)
            Try

                ' Empty content or an empty tag adds nothing and leaves colResults unchanged.
                If String.IsNullOrEmpty(strContent) Then Exit Sub
                If String.IsNullOrEmpty(OpenTag) OrElse String.IsNullOrEmpty(CloseTag) Then Exit Sub

                Dim pattern As String =
        Regex.Escape(OpenTag) & "(.*?)" &
        Regex.Escape(CloseTag)

                ' Matches do not overlap and run left to right. "<a>1</a><a>2</a>" yields "1" and
                ' then "2". Case is ignored, and content may span lines.
                For Each found As Match In Regex.Matches(
            strContent,
            pattern,
            RegexOptions.IgnoreCase Or RegexOptions.Singleline)

                    If found.Success Then
                        Dim value As String

                        If IncludeTagText Then
                            value = found.Value
                        Else
                            value = found.Groups(1).Value
                        End If

                        ' Empty contents such as "<a></a>" are never added.
                        If Not value Is Nothing AndAlso value.Length <> 0 Then
                            If UniqueOnly Then
                                ' With UniqueOnly, the value is both the item and its key, and a
                                ' value already present is skipped.
                                If Not colResults.Contains(value) Then
                                    colResults.Add(value, value, Nothing, Nothing)
                                End If
                            Else
                                colResults.Add(value, "", Nothing, Nothing)
                            End If
                        End If
                    End If
                Next
            Catch ex As Exception
                cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try
        End Sub

        Public Sub ExtractAllBetweenOld(ByVal strContent As String, ByVal OpenTag As String, ByVal CloseTag As String, ByVal colResults As clsCollection(Of String), ByVal UniqueOnly As Boolean)
            ExtractAllBetweenOld(strContent, OpenTag, CloseTag, colResults, UniqueOnly, False)
        End Sub
        Public Sub ExtractAllBetweenOld(ByVal strContent As String, ByVal OpenTag As String, ByVal CloseTag As String, ByVal colResults As clsCollection(Of String), ByVal UniqueOnly As Boolean, ByVal IncludeTagText As Boolean)
            Try
                Dim i, x As Integer
                Dim strTemp As String = ""
                Dim nOpenTagLength As Int32 = OpenTag.Length
                i = CompatStd.Instr(strContent, OpenTag, CompatStd.CompareMethod.Text)
                While i > 0
                    ' i becomes the 0-based index of the first content character. For "<a>xy</a>",
                    ' Instr gives 1 and i becomes 3.
                    i = i + nOpenTagLength - 1
                    ' The search starts at the first content character. x is the 1-based position
                    ' of the close tag, which is 6 in the example.
                    x = CompatStd.Instr(i + 1, strContent, CloseTag, CompatStd.CompareMethod.Text)
                    If x = 0 Then Exit While
                    ' x is now 0-based, so Substring(i, x - i) is the content. In the example,
                    ' Substring(3, 2) gives "xy".
                    x = x - 1
                    ' x equal to i means the open tag is followed directly by the close tag, with
                    ' no content between them.
                    If x = i Then
                        ' The next open tag is searched for from the close tag on.
                        i = CompatStd.Instr(x + 1, strContent, OpenTag, CompatStd.CompareMethod.Text)
                    Else

                        strTemp = strContent.Substring(i, x - i)
                        If IncludeTagText Then
                            strTemp = OpenTag & strTemp & CloseTag
                        End If
                        If UniqueOnly Then
                            If Not colResults.Contains(strTemp) Then
                                colResults.Add(strTemp, strTemp, Nothing, Nothing)
                            End If
                        Else
                            colResults.Add(strTemp, "", Nothing, Nothing)
                        End If
                        'add strTemp to collection,
                        ' unique (strTemp) etc
                        i = CompatStd.Instr(x, strContent, OpenTag, CompatStd.CompareMethod.Text)
                    End If
                End While
            Catch ex As Exception
                cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try
        End Sub
        Public Function ExtractAllBetweenUsingRegex(ByVal strContent As String, ByVal OpenTag As String, ByVal CloseTag As String) As System.Text.RegularExpressions.MatchCollection
            'This is clearly a faster, more sufficient method.

            'to effectively extract fragments of text that can contain embedded tags

            Dim openPattern As String = Regex.Escape(OpenTag)
            Dim closePattern As String = Regex.Escape(CloseTag)
            Dim pattern As String = openPattern & "(.*?)" & closePattern
            Dim rxTags As System.Text.RegularExpressions.Regex

            ' Multiline does not let '.' match a newline, so unlike ExtractAllBetween these
            ' matches never span lines. No exception is caught here.
            rxTags = New System.Text.RegularExpressions.Regex(pattern, RegexOptions.Multiline Or RegexOptions.IgnoreCase)

            Return rxTags.Matches(strContent)

        End Function
    End Class
End Namespace
