' Writes and reads tagged, XML-like text by plain string search, not with an XML parser. Each
' Enclose method turns a value into text and wraps it in a start and end tag. The matching Extract
' method finds the first start tag, case-insensitively, and the next end tag through
' ExtractFromTags, then converts the text between them back. Formats come in pairs: HtmlEncode
' with HtmlDecode, CDATA wrapping, base64, -1/0 booleans, ARGB integers for colours, and a
' comma/dot swap for doubles controlled by modDateTime.CommaThousandSeparator. Overloads that take
' a bare tag name build "<name>" and "</name>" with CreateOpenTag and CreateCloseTag. Missing or
' unreadable data gives defaults such as 0, False, Color.Empty, an empty string or a zero-tick
' Date, and some paths log the exception through cLog.AddAction.
Option Strict Off

Imports System.Reflection
Imports System.Text
Imports System.Text.RegularExpressions
Imports LibLorbeto.Compat
Imports LibLorbeto.Globals.modGlobals

Namespace LibLorbeto.XMLClasses
Public Class clsXml

#Region "New Stuff"

    'New XML code converted to .NET from clsXML5

    Public ReadOnly Property XMLHeaderUTF() As String
        Get
            ' Always names UTF-8, whatever the machine's settings are, and XMLHeaderV6 returns
            ' this same text.
            Dim strtemp As String = "<?xml version=""1.0"" encoding=" & Convert.ToChar(34) & "utf-8" & Convert.ToChar(34) & "?>"
            Return strtemp
        End Get
    End Property
    Public ReadOnly Property XMLHeaderV6() As String
        Get
            Return XMLHeaderUTF
        End Get
    End Property
    ''' <summary>
    ''' Returns the XMLHeaderV5 text, so the encoding it declares comes from the system default, not
    ''' a fixed name.
    ''' </summary>
    Public ReadOnly Property XMLHeaderSysEnc() As String
        Get
            Return XMLHeaderV5
        End Get
    End Property
    Public ReadOnly Property XMLHeaderV5() As String
        Get
            Dim strtemp As String
            Dim strEnc As String

            ' BodyName of Encoding.Default depends on the platform and the system code page, so
            ' two machines can write different headers from the same code.
            strEnc = System.Text.Encoding.Default.BodyName
            strtemp = "<?xml version=""1.0"" encoding=""" & strEnc & """?>"
            Return strtemp
        End Get
    End Property

    ''' <summary>
    ''' Builds "&lt;TagText&gt;" and "&lt;/TagText&gt;" from the bare name and returns only the
    ''' inner text of the first match.
    ''' </summary>
    Public Function Extract(ByVal strData As String, ByVal TagText As String) As String
        Extract = ExtractFromTags(strData, CreateOpenTag(TagText), CreateCloseTag(TagText), False)
    End Function
    Public Function Extract(ByVal strData As String, ByVal StartTag As String, ByVal EndTag As String) As String
        Extract = ExtractFromTags(strData, StartTag, EndTag, False)
    End Function
    Public Function ExtractBetweenTags(ByVal strData As String, ByVal StartTag As String, ByVal EndTag As String) As String
        Return ExtractFromTags(strData, StartTag, EndTag, False)
    End Function

    ''' <summary>
    ''' Every "&lt;" is replaced, so "&lt;a&gt;" becomes "&lt;/a&gt;", and any attributes inside the
    ''' open tag stay in the result.
    ''' </summary>
    Public Function ConvertToCloseTag(ByVal OpenTag As String) As String

        Dim strtemp As String

        strtemp = OpenTag.Replace("<", "</")
        Return strtemp

    End Function

    ''' <summary>
    ''' Returns the first match together with its own start and end tags, which ExtractXMLArray
    ''' needs so the outer element stays intact before it is split.
    ''' </summary>
    Public Function ExtractWithTags(ByVal strData As String, ByVal StartTag As String, ByVal EndTag As String) As String
        Return ExtractFromTags(strData, StartTag, EndTag, True)
    End Function

    ''' <summary>
    ''' Works on 1-based positions, where 0 means not found. For strData "&lt;a&gt;xy&lt;/a&gt;"
    ''' with StartTag "&lt;a&gt;" (length 3), the start tag is found at 1 and moved past to 4, and
    ''' "&lt;/a&gt;" is found at 6. Without tags the result is Substring(3, 2) = "xy". With tags it
    ''' is Substring(0, 6 - 1 + 4) = all 9 characters. If there is no end tag, the result runs from
    ''' the start tag to the end of the data. If there is no start tag, the result is "".
    ''' </summary>
    Public Function ExtractFromTags(ByVal strData As String, ByVal StartTag As String, ByVal EndTag As String, ByVal KeepTags As Boolean) As String
        Dim lngStartTagPos As Integer
        Dim lngEndTagPos As Integer
        Dim lngTagLen As Integer
        Dim strtemp As String

        lngTagLen = StartTag.Length

        ExtractFromTags = ""

        ' Text comparison makes the search ignore case, so "<Name>" also matches "<name>". The end
        ' tag is searched only from just after the start tag, so the first end tag after it wins,
        ' even when the same tags are nested.
        lngStartTagPos = CompatStd.Instr(1, strData, StartTag, CompatStd.CompareMethod.Text)

        If lngStartTagPos <> 0 Then
            'We've found the start tag
            lngStartTagPos = lngStartTagPos + lngTagLen

            'Look for the end tag
            lngEndTagPos = CompatStd.Instr(lngStartTagPos, strData, EndTag, CompatStd.CompareMethod.Text)

            'Return
            If lngEndTagPos = 0 Then
                'We haven't found the close tag so just send back everything till the end of the data as we've got this far
                strtemp = strData.Substring(lngStartTagPos - lngTagLen - 1)
            Else
                ' The length counts from the start tag's first character through the last
                ' character of the end tag, so both tags are included.
                If KeepTags Then
                    strtemp = strData.Substring(lngStartTagPos - lngTagLen - 1, lngEndTagPos - (lngStartTagPos - lngTagLen) + EndTag.Length)
                Else
                    'We've found the close tag so just send back everything between the 2
                    strtemp = strData.Substring(lngStartTagPos - 1, lngEndTagPos - lngStartTagPos)
                End If
            End If
            ' This also removes the start tag from the no-end-tag result and any further copies of
            ' either tag inside the text. String.Replace is case-sensitive, so only copies with
            ' the exact casing passed in are removed.
            If KeepTags = False Then
                strtemp = strtemp.Replace(StartTag, "")
                strtemp = strtemp.Replace(EndTag, "")
            End If

            ExtractFromTags = If(strtemp, "")
        End If

    End Function
    ''' <summary>
    ''' Changes the caller's string in place and removes every occurrence, ignoring case because of
    ''' Text comparison. An empty Character leaves the string unchanged.
    ''' </summary>
    Public Sub RemoveChar(ByRef StringtoStrip As String, ByVal Character As String)

        If Character <> "" Then
            StringtoStrip = CompatStd.Replace(StringtoStrip, Character, "", 1, -1, CompatStd.CompareMethod.Text)
        End If

    End Sub
    Public Function EncloseString(ByVal sText As String, ByVal TagText As String) As String
        Return EncloseString(sText, CreateOpenTag(TagText), CreateCloseTag(TagText))
    End Function
    ''' <summary>
    ''' The text goes through HtmlEncode, so "&lt;", "&amp;" and spaces cannot break the markup.
    ''' ExtractString reverses this with HtmlDecode; reading the value any other way returns the
    ''' encoded form, for example "a b" as "a%20b".
    ''' </summary>
    Public Function EncloseString(ByVal sText As String, ByVal StartTag As String, ByVal EndTag As String) As String
        Return StartTag & HtmlEncode(sText) & EndTag
    End Function
    ''' <summary>
    ''' The RTF text is inserted unchanged, so the caller must make sure it contains no text that
    ''' looks like EndTag.
    ''' </summary>
    Public Function EncloseRTF(ByVal strRTF As String, ByVal StartTag As String, ByVal EndTag As String) As String
        Return StartTag & strRTF & EndTag
    End Function
    Public Function EncloseDate(ByVal dDate As Date, ByVal TagText As String) As String
        Return EncloseDate(dDate, CreateOpenTag(TagText), CreateCloseTag(TagText))
    End Function
    ''' <summary>
    ''' Formatting is left to modDateTime.DateToString. ExtractDate reads the value back with
    ''' Date.TryParse under the current culture.
    ''' </summary>
    Public Function EncloseDate(ByVal dDate As Date, ByVal StartTag As String, ByVal EndTag As String) As String
        Dim strDate As String

        strDate = modDateTime.DateToString(dDate)
        Return StartTag & strDate & EndTag
    End Function
    Public Function EncloseDateWithoutTime(ByVal dDate As Date, ByVal StartTag As String, ByVal EndTag As String) As String
        Dim strDate As String

        strDate = modDateTime.DateToStringNoTime(dDate)
        Return StartTag & strDate & EndTag
    End Function
    Public Function EncloseTime(ByVal dDate As Date, ByVal TagText As String) As String
        Return EncloseTime(dDate, CreateOpenTag(TagText), CreateCloseTag(TagText))
    End Function
    ''' <summary>
    ''' Only modDateTime.TimeToString decides what part of the date is written. ExtractTime keeps
    ''' just the time of day on read.
    ''' </summary>
    Public Function EncloseTime(ByVal dDate As Date, ByVal StartTag As String, ByVal EndTag As String) As String
        Dim strTime As String

        strTime = modDateTime.TimeToString(dDate)
        Return StartTag & strTime & EndTag
    End Function
    Public Function EncloseDateWithSeconds(ByVal dDate As Date, ByVal StartTag As String, ByVal EndTag As String) As String

        Dim strDate As String

        strDate = modDateTime.DateToStringWithTime(dDate)
        Return StartTag & strDate & EndTag
    End Function
    Public Function EncloseBool(ByVal bBool As Boolean, ByVal TagText As String) As String
        Return EncloseBool(bBool, CreateOpenTag(TagText), CreateCloseTag(TagText))
    End Function
    ''' <summary>
    ''' Writes -1 for True and 0 for False. ExtractBool turns these back with CBool, which also
    ''' accepts "True" and "False".
    ''' </summary>
    Public Function EncloseBool(ByVal bBool As Boolean, ByVal StartTag As String, ByVal EndTag As String) As String
        If bBool = True Then
            Return StartTag & "-1" & EndTag
        Else
            Return StartTag & "0" & EndTag
        End If
    End Function

    ''' <summary>
    ''' The colour is stored as one signed ARGB integer, which ExtractColour turns back with
    ''' Color.FromArgb. A named colour therefore comes back as a plain ARGB colour, not by its name.
    ''' </summary>
    Public Function EncloseColour(ByVal Colour As System.Drawing.Color, ByVal StartTag As String, ByVal EndTag As String) As String
        Return StartTag & Colour.ToArgb() & EndTag
    End Function
    Public Function EncloseColour(ByVal Colour As System.Drawing.Color, ByVal Tag As String) As String
        Return EncloseColour(Colour, CreateOpenTag(Tag), CreateCloseTag(Tag))
    End Function

    Public Function EncloseCData(ByVal StringToEncode As String, ByVal TagText As String) As String
        Return EncloseCData(StringToEncode, CreateOpenTag(TagText), CreateCloseTag(TagText))
    End Function
    ''' <summary>
    ''' Nothing is treated as empty text. Form-feed characters, ChrW(12), are removed before
    ''' wrapping, and the text is wrapped in a CDATA section inside the tags, so markup characters
    ''' need no encoding.
    ''' </summary>
    Public Function EncloseCData(ByVal StringToEncode As String, ByVal StartTag As String, ByVal EndTag As String) As String

        Try

            If StringToEncode Is Nothing Then
                StringToEncode = ""
            End If

            'Protect against invalidating our already existing CDATA tags
            If StringToEncode.Contains("<![CDATA[") Then
                ' Any CDATA opener or closer already in the text is changed to a look-alike
                ' sequence, so it cannot end the new section early. ExtractCData does not change
                ' these sequences back.
                StringToEncode = StringToEncode.Replace("<![CDATA[", "<!(CDATA(")
            End If
            If StringToEncode.Contains("]]>") Then
                StringToEncode = StringToEncode.Replace("]]>", "))>")
            End If

            'Remove anything that is not allowed
            StringToEncode = CompatStd.Replace(StringToEncode, ChrW(12), "")

            Return StartTag & "<![CDATA[" & StringToEncode & "]]>" & EndTag
        Catch ex As Exception
            ' On failure the text is returned as far as it was processed, without tags or CDATA
            ' wrapping, and the error is logged.
            EncloseCData = StringToEncode
            cLog.AddAction(ex, MethodBase.GetCurrentMethod())
        End Try

    End Function

    ''' <summary>
    ''' Adds only the brackets, with no checks, so an empty name gives "&lt;&gt;" and a name that
    ''' already has brackets gives "&lt;&lt;name&gt;&gt;".
    ''' </summary>
    Public Function CreateOpenTag(ByVal TagText As String) As String
        Return "<" & TagText & ">"
    End Function
    Public Function CreateCloseTag(ByVal TagText As String) As String
        Return "</" & TagText & ">"
    End Function
    Public Function EncloseInt(ByVal nNumber As Integer, ByVal TagText As String) As String
        Return EncloseInt(nNumber, CreateOpenTag(TagText), CreateCloseTag(TagText))
    End Function
    Public Function EncloseInt(ByVal nNumber As Integer, ByVal StartTag As String, ByVal EndTag As String) As String
        Return StartTag & nNumber.ToString & EndTag
    End Function
    Public Function EncloseLong(ByVal nNumber As Long, ByVal TagText As String) As String
        Return EncloseLong(nNumber, CreateOpenTag(TagText), CreateCloseTag(TagText))
    End Function
    Public Function EncloseLong(ByVal nNumber As Long, ByVal StartTag As String, ByVal EndTag As String) As String
        Return StartTag & nNumber.ToString & EndTag
    End Function
    Public Function EncloseFloat(ByVal nNumber As Double, ByVal TagText As String) As String
        Return EncloseFloat(nNumber, CreateOpenTag(TagText), CreateCloseTag(TagText))
    End Function
    Public Function EncloseFloat(ByVal nNumber As Double, ByVal StartTag As String, ByVal EndTag As String) As String
        Dim strtemp As String

        ' nNumber.ToString uses the current culture, so the decimal mark depends on the machine.
        strtemp = StartTag & nNumber.ToString & EndTag

        ' When the flag is set, every comma in the whole string, tags included, becomes a dot. For
        ' example, "1,5" is written as "1.5", and ExtractFloat swaps it back before parsing.
        If modDateTime.CommaThousandSeparator Then
            strtemp = strtemp.Replace(",", ".")
        End If

        Return strtemp
    End Function
    Public Function Enclose(ByVal strData As String, ByVal TagText As String) As String
        Return Enclose(strData, CreateOpenTag(TagText), CreateCloseTag(TagText))
    End Function
    ''' <summary>
    ''' No encoding is applied, so strData must already be valid for the surrounding markup.
    ''' </summary>
    Public Function Enclose(ByVal strData As String, ByVal StartTag As String, ByVal EndTag As String) As String
        Return StartTag & strData & EndTag
    End Function

    ''' <summary>
    ''' Unicode selects UTF-8 bytes, and False selects ASCII bytes, which turns non-ASCII characters
    ''' into "?" before base64 encoding.
    ''' </summary>
    Public Function EncloseBase64(ByVal strData As String, ByVal StartTag As String, ByVal EndTag As String, ByVal Unicode As Boolean) As String
        Return StartTag & EncodeMime64String(strData, Unicode) & EndTag
    End Function

    ''' <summary>
    ''' Always uses UTF-8 and ignores Dummy. A call that passes a start tag and an end tag as two
    ''' strings resolves here. The start tag is then wrapped again, for example "&lt;a&gt;" becomes
    ''' "&lt;&lt;a&gt;&gt;", and the end tag is dropped, so explicit tags need the four-argument
    ''' overload.
    ''' </summary>
    Public Function EncloseBase64(ByVal strData As String, ByVal TagText As String, ByVal Dummy As String) As String
        Dim bUnicode As Boolean = True
        Return CreateOpenTag(TagText) & EncodeMime64String(strData, bUnicode) & CreateCloseTag(TagText)
    End Function
    Public Function EncloseBase64(ByVal strData As String, ByVal TagText As String, ByVal Unicode As Boolean) As String
        Return CreateOpenTag(TagText) & EncodeMime64String(strData, Unicode) & CreateCloseTag(TagText)
    End Function
    Public Function ExtractInt(ByVal strData As String, ByVal TagText As String) As Integer
        Return ExtractInt(strData, CreateOpenTag(TagText), CreateCloseTag(TagText))
    End Function
    ''' <summary>
    ''' Missing tags and empty content give 0. Text that CInt cannot convert, or a value out of
    ''' Integer range, is caught and also gives 0, without logging.
    ''' </summary>
    Public Function ExtractInt(ByVal strData As String, ByVal StartTag As String, ByVal EndTag As String) As Integer
        Dim strNum As String

        strNum = ExtractFromTags(strData, StartTag, EndTag, False)

        Try
            If strNum.Length = 0 Then
                Return 0
            Else
                Return CInt(strNum)
            End If
        Catch ex As Exception
            Return 0
        End Try
    End Function
    Public Function ExtractLong(ByVal strData As String, ByVal TagText As String) As Long
        Return ExtractLong(strData, CreateOpenTag(TagText), CreateCloseTag(TagText))
    End Function
    ''' <summary>
    ''' Unlike ExtractInt there is no Try here, so non-numeric or out-of-range text makes CLng throw
    ''' to the caller. Only empty content gives 0.
    ''' </summary>
    Public Function ExtractLong(ByVal strData As String, ByVal StartTag As String, ByVal EndTag As String) As Long
        Dim strNum As String
        strNum = ExtractFromTags(strData, StartTag, EndTag, False)

        If strNum.Length = 0 Then
            Return 0
        Else
            Return CLng(strNum)
        End If

    End Function

    Public Function ExtractColour(ByVal strData As String, ByVal StartTag As String, ByVal EndTag As String) As System.Drawing.Color

        Dim strColour As String

        Try
            strColour = ExtractFromTags(strData, StartTag, EndTag, False)
            ' The number is checked first, so missing or non-numeric content gives Color.Empty.
            ' Values outside Integer range make CInt throw, which is caught and also gives
            ' Color.Empty.
            If CompatStd.IsNumeric(strColour) Then
                Return System.Drawing.Color.FromArgb(CInt(strColour))
            Else
                Return System.Drawing.Color.Empty
            End If
        Catch ex As Exception
            Return System.Drawing.Color.Empty
        End Try

    End Function
    ''' <summary>
    ''' Only the open tag is searched for; whether a matching close tag exists is not checked.
    ''' </summary>
    Public Function ContainsTag(ByVal strData As String, ByVal TagString As String) As Boolean

        'Does this string contain this particular tag string?

        'If the user didn't supply us with the leading angle bracket then add one
        If TagString.StartsWith("<") = False Then
            ' A bare name becomes a complete tag, so "item" matches "<item>" only. A string
            ' already starting with "<" is used as given, so "<item" also matches "<item x='1'>".
            TagString = CreateOpenTag(TagString)
        End If

        ' IndexOf with CurrentCultureIgnoreCase compares ignoring case, consistent with the Text
        ' comparison used by ExtractFromTags.
        If strData.IndexOf(TagString, StringComparison.CurrentCultureIgnoreCase) >= 0 Then
            Return True
        Else
            Return False
        End If

    End Function

    Public Function ExtractColour(ByVal strData As String, ByVal Tag As String) As System.Drawing.Color

        Return ExtractColour(strData, CreateOpenTag(Tag), CreateCloseTag(Tag))

    End Function
    Public Function ExtractCData(ByVal strData As String, ByVal TagText As String) As String
        Return ExtractCData(strData, CreateOpenTag(TagText), CreateCloseTag(TagText))
    End Function
    Public Function ExtractCData(ByVal strData As String, ByVal StartTag As String, ByVal EndTag As String) As String

        Dim strTemp As String

        Try
            ' The CDATA markers are added to the tags themselves, so a value matches here only
            ' when "<![CDATA[" follows the start tag directly and "]]>" comes directly before the
            ' end tag.
            strTemp = ExtractFromTags(strData, StartTag & "<![CDATA[", "]]>" & EndTag, False)

            ' A value written without CDATA, such as one from Enclose, is still read through the
            ' plain-tag path. The fallback is taken only when the CDATA form is absent. An empty
            ' CDATA section with the CDATA opener present stays "".
            If strTemp.Length = 0 Then
                If strData.Contains(StartTag & "<![CDATA[") = False Then
                    If strData.Contains(StartTag) Then
                        strTemp = ExtractFromTags(strData, StartTag, EndTag, False)
                    End If
                End If
            End If

            ExtractCData = strTemp
        Catch ex As Exception
            ExtractCData = ""
            cLog.AddAction(ex, MethodBase.GetCurrentMethod())
        End Try

    End Function
    Public Function ExtractFloat(ByVal strData As String, ByVal TagText As String) As Double
        Return ExtractFloat(strData, CreateOpenTag(TagText), CreateCloseTag(TagText))
    End Function
    Public Function ExtractFloat(ByVal strData As String, ByVal StartTag As String, ByVal EndTag As String) As Double
        Dim strMoney As String

        Try
            strMoney = ExtractFromTags(strData, StartTag, EndTag, False)
            If strMoney.Trim = "" Then
                ExtractFloat = 0
            Else
                ' Mirrors EncloseFloat: the stored dot is turned back into a comma before CDbl
                ' parses under the current culture. For example, "1.5" becomes "1,5".
                If modDateTime.CommaThousandSeparator Then
                    ExtractFloat = CDbl(strMoney.Replace(".", ","))
                Else
                    ExtractFloat = CDbl(strMoney)
                End If
            End If
        Catch ex As Exception
            ' Blank content gives 0 without logging. Text that cannot be parsed also gives 0, and
            ' that case is logged.
            ExtractFloat = 0
            cLog.AddAction(ex, MethodBase.GetCurrentMethod())
        End Try
    End Function
    Public Function ExtractBool(ByVal strData As String, ByVal TagText As String) As Boolean
        Return ExtractBool(strData, CreateOpenTag(TagText), CreateCloseTag(TagText))
    End Function
    Public Function ExtractBool(ByVal strData As String, ByVal StartTag As String, ByVal EndTag As String) As Boolean

        Dim bolBool As Boolean
        Dim strBool As String

        bolBool = False
        Try
            ' Missing or empty content leaves the result False. Any text CBool rejects, such as
            ' "yes", is logged and also gives False.
            strBool = ExtractBetweenTags(strData, StartTag, EndTag)
            If strBool.Length > 0 Then
                bolBool = CBool(strBool)
            End If
        Catch ex As Exception
            cLog.AddAction(ex, MethodBase.GetCurrentMethod())
        End Try
        Return bolBool
    End Function
    Public Function ExtractBoolean(ByVal strData As String, ByVal TagText As String) As Boolean

        Dim bolBool As Boolean
        bolBool = ExtractBool(strData, CreateOpenTag(TagText), CreateCloseTag(TagText))

        Return bolBool
    End Function

    Public Function ExtractBoolean(ByVal strData As String, ByVal StartTag As String, ByVal EndTag As String) As Boolean
        Return ExtractBool(strData, StartTag, EndTag)
    End Function

    Public Function ExtractTimeSpan(ByVal strData As String, ByVal TagText As String) As TimeSpan
        Return ExtractTimeSpan(strData, CreateOpenTag(TagText), CreateCloseTag(TagText))
    End Function
    Public Function ExtractTimeSpan(ByVal strData As String, ByVal StartTag As String, ByVal EndTag As String) As TimeSpan
        Dim strDate As String
        Dim d As Long
        Try
            strDate = ExtractBetweenTags(strData, StartTag, EndTag)
            ' The content is read as a tick count, so "10000000" gives one second. When CLng
            ' fails, the error is logged and the function ends without Return, which in VB yields
            ' the default TimeSpan of zero.
            d = CLng(strDate)
            Return New TimeSpan(d)
        Catch ex As Exception
            cLog.AddAction(ex, MethodBase.GetCurrentMethod())
        End Try

    End Function
    Public Function ExtractDate(ByVal strData As String, ByVal TagText As String) As Date
        Return ExtractDate(strData, CreateOpenTag(TagText), CreateCloseTag(TagText))
    End Function
    Public Function ExtractDate(ByVal strData As String, ByVal StartTag As String, ByVal EndTag As String) As Date
        Dim strDate As String
        ' Tick zero, the same value as Date.MinValue, stands for "no date" for callers to test
        ' against.
        Dim dNull As Date = New Date(0)
        Try
            strDate = ExtractBetweenTags(strData, StartTag, EndTag)

            Dim dDate As Date
            ' TryParse uses the current culture, and empty content fails the parse, so a missing
            ' tag also gives dNull.
            If Date.TryParse(strDate, dDate) = True Then
                Return dDate
            Else
                Return dNull
            End If
        Catch ex As Exception
            cLog.AddAction(ex, MethodBase.GetCurrentMethod())
            Return dNull
        End Try
    End Function
    Public Function ExtractTime(ByVal strData As String, ByVal TagText As String) As Date
        Return ExtractTime(strData, CreateOpenTag(TagText), CreateCloseTag(TagText))
    End Function
    Public Function ExtractTime(ByVal strData As String, ByVal StartTag As String, ByVal EndTag As String) As Date
        Dim strDate As String
        Dim dDate As Date

        Try
            strDate = ExtractBetweenTags(strData, StartTag, EndTag)
            If Date.TryParse(strDate, dDate) Then
                ' Only the time-of-day ticks are kept, so "14:30" comes back as 14:30 on the first
                ' day of the calendar. A failed parse leaves the function without Return, which
                ' gives the default Date, also tick zero.
                Return New Date(dDate.TimeOfDay.Ticks)
            End If
        Catch ex As Exception
            Return New Date(0)
        End Try
    End Function

    Public Function ExtractString(ByVal strData As String, ByVal TagText As String) As String
        Return ExtractString(strData, CreateOpenTag(TagText), CreateCloseTag(TagText))
    End Function
    Public Function ExtractString(ByVal strData As String, ByVal StartTag As String, ByVal EndTag As String) As String

        Try
            ' Pairs with EncloseString: the raw text between the tags is decoded from HtmlEncode's
            ' "%hh" and "&#hex;" forms.
            Return HtmlDecode(ExtractBetweenTags(strData, StartTag, EndTag))
        Catch ex As Exception
            ExtractString = ""
            cLog.AddAction(ex, MethodBase.GetCurrentMethod())
        End Try

    End Function

    ''' <summary>
    ''' Walks the string one character at a time. Letters, digits, ":", ".", ",", and "?" are
    ''' copied. "%" followed by two characters is read as a two-digit hex code. "&amp;#" followed by
    ''' text up to ";" is read as a hex code, not decimal, which matches HtmlEncode's output.
    ''' Anything else is copied unchanged, so plain text passes through.
    ''' </summary>
    Public Function HtmlDecode(ByVal StringToDecode As String) As String
        '<summary>
        'decode encoded characters in a string. a reverse process of html encoding.
        '</summary> 
        Dim strbuilder As New StringBuilder, len As Int32
        Dim character As String = "", ch As String = ""
        Dim tempVar As String

        If StringToDecode = "" Then
            Return ""
        End If
        len = StringToDecode.Length
        Dim i As Int32 = 0
        Do While i < len
            character = StringToDecode(i)
            tempVar = character
            If tempVar >= "a" AndAlso tempVar <= "z" OrElse tempVar >= "A" AndAlso tempVar <= "Z" OrElse tempVar >= "0" AndAlso tempVar <= "9" OrElse tempVar = ":" OrElse tempVar = "." OrElse tempVar = "," OrElse tempVar = "?" Then
                strbuilder.Append(character)
                i += 1
            ElseIf tempVar = "%" Then
                ' Length must exceed i + 2, so both hex digits exist. A "%" in the last two
                ' positions is copied as is. For "%3c", at i = 0, 3 > 2, and the pair "3c" gives
                ' "<".
                If StringToDecode.Length > i + 2 Then
                    ch = StringToDecode(i + 1) & StringToDecode(i + 2)
                    character = System.Convert.ToChar(CInt("&H" & ch))
                    strbuilder.Append(character)
                    i += 3
                Else ' we re at end sub-string
                    strbuilder.Append(character)
                    i += 1
                End If
            ElseIf tempVar = "&" Then
                If StringToDecode.Length > i + 1 Then
                    ' Only "&#" starts a reference. A named entity such as "&amp;" is left as it
                    ' is.
                    If StringToDecode(i + 1) = "#" Then
                        Dim bDecoded As Boolean = False
                        Try
                            Dim end1 As Int32 = StringToDecode.IndexOf(";"c, i + 1)
                            If end1 > 0 Then
                                ' Takes the characters between "&#" and the first ";" after it.
                                ' For "&#20ac;", ch = "20ac", which is read as hex to give the
                                ' euro sign.
                                ch = StringToDecode.Substring(i + 2, end1 - i - 2) 'Extract @HHHH;
                                character = System.Convert.ToChar(CInt("&H" & ch))
                                strbuilder.Append(character)
                                ' Skips the hex digits plus the three characters "&", "#" and ";".
                                ' For "&#20ac;" that is 4 + 3 = 7.
                                i += CompatStd.Len(ch) + 3
                                bDecoded = True
                            End If
                        Catch ex As Exception

                        End Try
                        ' When there is no ";" or the code is not valid hex, only the "&" is
                        ' emitted. The loop then continues with the next character, so the rest of
                        ' the text is copied unchanged.
                        If Not bDecoded Then
                            strbuilder.Append(StringToDecode(i))
                            i += 1
                        End If
                    Else
                        strbuilder.Append(character)
                        i += 1
                    End If
                Else ' we re at end sub-string
                    strbuilder.Append(character)
                    i += 1
                End If
            Else
                strbuilder.Append(character)
                i += 1
            End If
        Loop
        Return strbuilder.ToString
    End Function
    Public Function HtmlEncode(ByVal StringToEncode As String) As String
        '<summary>
        'encode all non-alphanumeric characters in a string to their HTML numeric
        'character references. example: tag -> &#60;tag&#62;
        '</summary>
        Dim strbuilder As New StringBuilder, len As Int32, character As Char, ch As Int32, str As String = ""
        If StringToEncode Is Nothing Then
            Return ""
        End If

        Try
            Dim i As Int32 = 0
            len = StringToEncode.Length - 1
            Do While i <= len
                character = StringToEncode.Chars(i)
                ' The characters copied here are the same set HtmlDecode copies, so each encoded
                ' character decodes back to itself.
                Select Case character
                    Case "a"c To "z"c
                        strbuilder.Append(character)
                    Case "A"c To "Z"c
                        strbuilder.Append(character)
                    Case "0"c To "9"c
                        strbuilder.Append(character)
                    Case ":"c
                        strbuilder.Append(character)
                    Case "."c
                        strbuilder.Append(character)
                    Case ","c
                        strbuilder.Append(character)
                    Case "?"c
                        strbuilder.Append(character)
                    Case Else
                        ch = Convert.ToInt32(character)
                        ' Codes below 256 become "%" plus two lowercase hex digits, so tab (9)
                        ' gives "%09" and "<" (60) gives "%3c". Higher codes become "&#", hex
                        ' digits and ";", so U+20AC gives "&#20ac;". "%" and "&" are escaped as
                        ' well, which lets HtmlDecode reverse the output without ambiguity.
                        If ch < 16 Then
                            str = "%0" + Convert.ToString(ch, 16)
                        ElseIf ch < 256 Then
                            str = "%" + Convert.ToString(ch, 16)
                        Else
                            str = ("&#" + Convert.ToString(ch, 16)) & ";"
                        End If

                        strbuilder.Append(str)
                End Select
                i += 1
            Loop
        Catch ex As Exception
        End Try

        Return strbuilder.ToString
    End Function
    ''' <summary>
    ''' A failed decode returns a one-element array holding a zero byte rather than Nothing, and
    ''' this overload does not log the error.
    ''' </summary>
    Public Function ExtractBase64(ByVal strData As String, ByVal StartTag As String, ByVal EndTag As String) As Byte()
        Try
            Return DecodeMime64String(ExtractBetweenTags(strData, StartTag, EndTag))
        Catch ex As Exception
            Dim array(0) As Byte
            Return array
        End Try
    End Function
    Public Function ExtractBase64(ByVal strData As String, ByVal TagText As String) As Byte()

        Dim StartTag As String
        Dim EndTag As String

        StartTag = CreateOpenTag(TagText)
        EndTag = CreateCloseTag(TagText)

        Try
            ' Same decoding as the overload above, except that failures are also logged.
            Return DecodeMime64String(ExtractBetweenTags(strData, StartTag, EndTag))
        Catch ex As Exception
            Dim array(0) As Byte
            cLog.AddAction(ex, MethodBase.GetCurrentMethod())
            Return array
        End Try

    End Function
    ''' <summary>
    ''' Keeps the outer element, with its tags, and splits it after each ElementCloseTag. The first
    ''' piece therefore still starts with XMLOpenTag, and the last slot holds the text after the
    ''' final element, such as XMLCloseTag.
    ''' </summary>
    Public Function ExtractXMLArray(ByVal XMLData As String, ByVal XMLOpenTag As String, ByVal XMLCloseTag As String, ByVal ElementCloseTag As String, ByRef DataArray() As String) As Boolean

        Dim bolRet As Boolean

        bolRet = False

        Try
            XMLData = ExtractWithTags(XMLData, XMLOpenTag, XMLCloseTag)
            ' When the outer element is missing, DataArray(0) is cleared and Exit Function returns
            ' False. This requires the caller's array to have at least one slot; otherwise the
            ' assignment throws, and the error is logged.
            If XMLData = "" Then
                DataArray(0) = ""
                Exit Function
            End If
            bolRet = ExtractXMLArray(XMLData, ElementCloseTag, DataArray)
        Catch ex As Exception
            cLog.AddAction(ex, MethodBase.GetCurrentMethod())
        End Try
        Return bolRet

    End Function
    ''' <summary>
    ''' Splits XMLData after each ElementCloseTag, keeping the tag on each piece, and redimensions
    ''' the caller's array. Returns True when the split completes.
    ''' </summary>
    Public Function ExtractXMLArray(ByVal XMLData As String, ByVal ElementCloseTag As String, ByRef DataArray() As String) As Boolean

        Dim bolRet As Boolean

        bolRet = False

        Try
            bolRet = MySplit(XMLData, ElementCloseTag, DataArray)
        Catch ex As Exception
            cLog.AddAction(ex.ToString, MethodBase.GetCurrentMethod())
        End Try
        Return bolRet

    End Function

    Public Function StripBetweenTagsF(ByVal StringToAlter As String, ByVal TagText As String) As String

        ' Builds the tags with cXML's CreateOpenTag and CreateCloseTag, then passes them to
        ' cText.StripBetweenTagsF.
        Return cText.StripBetweenTagsF(StringToAlter, cXML.CreateOpenTag(TagText), cXML.CreateCloseTag(TagText))

    End Function

    Public Function StripBetweenTagsF(ByVal StringToAlter As String, ByVal StartTag As String, ByVal EndTag As String) As String

        Return cText.StripBetweenTagsF(StringToAlter, StartTag, EndTag)

    End Function

#End Region

    ''' <summary>
    ''' Collects the 1-based position of every Sep, ignoring case, then adds strData.Length - 1 as a
    ''' final entry, so DataArray gets one slot per separator plus one. Each piece runs from just
    ''' after the previous separator through the end of the next separator. For
    ''' "&lt;i&gt;a&lt;/i&gt;&lt;i&gt;b&lt;/i&gt;" (length 16) with Sep "&lt;/i&gt;", the positions
    ''' are 5 and 13, plus 15. This gives "&lt;i&gt;a&lt;/i&gt;", then "&lt;i&gt;b&lt;/i&gt;", and a
    ''' last slot left as Nothing because no text follows.
    ''' </summary>
    Private Function MySplit(ByVal strData As String, ByVal Sep As String, ByRef DataArray() As String) As Boolean

        Dim c As Collections.ObjectModel.Collection(Of Integer)
        Dim i, ThisPos, LastPos, Count, SingleLen, AmountToGrab, ItemNum, UpperBound As Integer

        MySplit = False

        Try
            'Store each element position in a collection
            c = New Collections.ObjectModel.Collection(Of Integer)
            i = 0
            SingleLen = Sep.Length

            Do
                ' Searching from i + 1 finds the next match even when separators touch. The loop
                ' stops when Instr returns 0.
                i = CompatStd.Instr(i + 1, strData, Sep, CompatStd.CompareMethod.Text)
                If i > 0 Then
                    c.Add(i)
                End If
            Loop Until i = 0

            'Add the last element
            c.Add(strData.Length - 1)

            'Now extract the elements from strData and store them in DataArray
            Count = c.Count
            If Count = 0 Then
                'Return just one element
                ReDim DataArray(0)
                DataArray(0) = strData
                MySplit = True
            Else
                'Loop for each element in the collection, pulling
                'out the data from strData
                ReDim DataArray(Count - 1)
                UpperBound = Count - 1
                LastPos = 0
                ItemNum = 0

                For Each ThisPos In c
                    ' ThisPos is 1-based and LastPos is a 0-based index, so the piece length is
                    ' the gap between them plus the separator. In the example above, 5 - (0 + 1) +
                    ' 4 = 8.
                    AmountToGrab = (ThisPos - (LastPos + 1)) + SingleLen
                    If ItemNum < UpperBound Then
                        DataArray(ItemNum) = strData.Substring(LastPos, AmountToGrab)
                    ElseIf LastPos < strData.Length Then
                        DataArray(ItemNum) = strData.Substring(LastPos)
                    End If
                    ItemNum += 1
                    ' Moves LastPos to the 0-based index just past the separator. In the example,
                    ' 5 + 4 - 1 = 8, where "<i>b" begins.
                    LastPos = ThisPos + SingleLen - 1
                Next
                MySplit = True
            End If

        Catch ex As Exception

        End Try

    End Function
    Public Function RemoveDoubleSpaces(ByVal StringToClean As String) As String

        Try
            ' Only runs of the space character are collapsed; tabs and line breaks are kept.
            ' Nothing makes Regex.Replace throw, which is caught, so Nothing comes back.
            StringToClean = System.Text.RegularExpressions.Regex.Replace(StringToClean, "[ ][ ]+", " ")
        Catch ex As Exception

        End Try

        Return StringToClean

    End Function
    Public Function DecodeMime64ToArray(ByVal Content As String) As Byte()

        Dim Data(0) As Byte
        Try
            ' Invalid base64 is logged and leaves Data as its initial one-element zero array, so
            ' callers never receive Nothing from this path.
            Data = Convert.FromBase64String(New String(Content.ToCharArray))

        Catch ex As Exception
            cLog.AddAction(ex, MethodBase.GetCurrentMethod())
        End Try

        Return Data

    End Function
    Public Function DecodeMime64String(ByVal Content As String) As Byte()

        Dim encoding As ASCIIEncoding
        Dim data() As Byte

        Try
            encoding = New ASCIIEncoding

            'Remove line breaks and anything from the question mark onwards
            Content = Content.Replace(modCompatGlobals.vbCr, "")
            Content = Content.Replace(modCompatGlobals.vbLf, "")
            ' Everything from the first "?" on is dropped before decoding, so "QUJD?x=1" decodes
            ' only "QUJD".
            If Content.Contains("?") Then
                Content = Content.Substring(0, Content.IndexOf("?"))
            End If

            data = DecodeMime64ToArray(Content)
        Catch ex As Exception
            cLog.AddAction(ex, MethodBase.GetCurrentMethod())
            data = New Byte(0) {}
        End Try

        Return data

    End Function

    Public Function EncodeMime64String(ByVal Content As String, ByVal Unicode As Boolean) As String

        Dim Data() As Byte

        Try
            EncodeMime64String = ""
            ' Empty content returns "" rather than an empty base64 string, which is also "".
            If Content.Length = 0 Then
                Exit Function
            End If
            If Unicode Then
                Data = System.Text.Encoding.UTF8.GetBytes(Content)
            Else
                Data = System.Text.Encoding.ASCII.GetBytes(Content)
            End If

            EncodeMime64String = Convert.ToBase64String(Data)
        Catch ex As Exception
            cLog.AddAction(ex, MethodBase.GetCurrentMethod())
            ' On failure, including Nothing content, the original text is returned unencoded after
            ' logging.
            Return Content
        End Try

    End Function

#Region "New ExtractAllBetween code added 1.15.0.25"

    Public Sub ExtractAllBetween(ByVal strContent As String, ByVal OpenTag As String, ByVal CloseTag As String, ByVal colResults As clsCollection(Of String), ByVal UniqueOnly As Boolean)
        ExtractAllBetween(strContent, OpenTag, CloseTag, colResults, UniqueOnly, False)
    End Sub
    ''' <summary>
    ''' Collects the inner text of every OpenTag...CloseTag pair, ignoring case, in order into
    ''' colResults, which the caller owns and which is not cleared first. With UniqueOnly set,
    ''' values the collection already contains are skipped. With IncludeTagText set, the pieces are
    ''' re-wrapped in the tags exactly as passed, not as they appear in the text.
    ''' </summary>
    Public Sub ExtractAllBetween(ByVal strContent As String, ByVal OpenTag As String, ByVal CloseTag As String, ByVal colResults As clsCollection(Of String), ByVal UniqueOnly As Boolean, ByVal IncludeTagText As Boolean)
        Try
            Dim lngPosOpen As Integer
            Dim lngPosClose As Integer
            Dim lngTextLength As Integer

            Dim NewRef As String = ""

            lngTextLength = OpenTag.Length

            ' Instr returns a 1-based position, and 0 ends the loop at once when no open tag is
            ' present.
            lngPosOpen = CompatStd.Instr(strContent, OpenTag, CompatStd.CompareMethod.Text) 'Locate the first tag if it exists
            ' For "<r>a</r><r>b</r>" with "<r>" (length 3), the first match is at 1, so lngPosOpen
            ' becomes 3, the 0-based index of "a". The close tag is found at 5, lngPosClose
            ' becomes 4, and Substring(3, 1) gives "a".
            While lngPosOpen > 0
                'We have found a tag
                lngPosOpen = lngPosOpen + lngTextLength - 1
                'Now find the close tag
                lngPosClose = CompatStd.Instr(lngPosOpen + 1, strContent, CloseTag, CompatStd.CompareMethod.Text)
                ' An open tag with no close tag after it ends the scan. Values already added stay
                ' in colResults.
                If lngPosClose = 0 Then
                    Exit Sub
                End If
                lngPosClose = lngPosClose - 1

                'Grab this reference out of the string and add it to the collection
                NewRef = strContent.Substring(lngPosOpen, lngPosClose - lngPosOpen)

                If IncludeTagText Then
                    NewRef = OpenTag & NewRef & CloseTag
                End If

                If UniqueOnly Then
                    If colResults.Contains(NewRef) = False Then
                        colResults.Add(NewRef, "", Nothing, Nothing)
                    End If
                Else
                    colResults.Add(NewRef, "", Nothing, Nothing)
                End If

                ' The next open tag is searched from the 1-based position of the close tag just
                ' found, so the search resumes after the last match and the loop keeps advancing
                ' through the text.
                lngPosOpen = CompatStd.Instr(lngPosClose, strContent, OpenTag, CompatStd.CompareMethod.Text)
            End While
        Catch ex As Exception
            cLog.AddAction(ex, MethodBase.GetCurrentMethod())
        End Try
    End Sub

#End Region

End Class
End Namespace
