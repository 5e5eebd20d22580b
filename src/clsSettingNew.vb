' Holds one named setting and converts it to and from a pair of XML elements, a "Key" element
' followed by a "Val" element, using the shared cXML helper. The runtime type of the stored value
' decides how the value is written and read. So CreateFromXML needs a value of the wanted type
' already stored, as the two-argument constructor provides.
Imports System.Xml.Serialization
Imports LibLorbeto.Globals
Namespace LibLorbeto
Public Class clsSettingNew(Of t)

    Public Key As String
    ''' <summary>
    ''' Declared without a type, so it holds whatever object was last assigned, and its runtime
    ''' type, not t, drives the branches below.
    ''' </summary>
    Private mvarValue

    Public Property Value As t
        Get
            Value = mvarValue
        End Get
        Set(value As t)
            mvarValue = value
        End Set
    End Property

    Private strValTag As String = "Val"
    Private strKeyTag As String = "Key"

    Public Sub New()

        ' Because this stores an empty string, a setting made here is read back by CreateFromXML
        ' as a string.
        mvarValue = ""

    End Sub

    Public Sub New(ByVal NewKey As String, ByVal NewValue As t)

        Key = NewKey
        mvarValue = NewValue

    End Sub


    Public Function CreateFromXML(ByVal XML As String) As Boolean
        Key = modXMLGlobal.cXML.Extract(XML, strKeyTag)

        ' The current value is used only for its type and is then overwritten.
        If TypeOf mvarValue Is String Then
            mvarValue = modXMLGlobal.cXML.ExtractString(XML, strValTag)
        ElseIf TypeOf mvarValue Is Date Then
            mvarValue = modXMLGlobal.cXML.ExtractDate(XML, strValTag)
        ElseIf TypeOf mvarValue Is Integer Or TypeOf Value Is Short Then
            mvarValue = modXMLGlobal.cXML.ExtractInt(XML, strValTag)
        ElseIf TypeOf mvarValue Is Long Then
            mvarValue = modXMLGlobal.cXML.ExtractLong(XML, strValTag)
        ElseIf TypeOf mvarValue Is Double Then
            ' Double and Single both go through ExtractFloat.
            mvarValue = modXMLGlobal.cXML.ExtractFloat(XML, strValTag)
        ElseIf TypeOf mvarValue Is Single Then
            mvarValue = modXMLGlobal.cXML.ExtractFloat(XML, strValTag)
        ElseIf TypeOf mvarValue Is Boolean Then
            mvarValue = modXMLGlobal.cXML.ExtractBool(XML, strValTag)
        ElseIf TypeOf mvarValue Is System.Drawing.Color Then
            mvarValue = modXMLGlobal.cXML.ExtractColour(XML, strValTag)
        Else
            mvarValue = modXMLGlobal.cXML.ExtractString(XML, strValTag)
        End If

        ' Returns True whatever the helpers extracted.
        Return True
    End Function

    Public Function DataAsXML() As String
        ' The Key element is written before the value, and the result has no enclosing element.
        Dim strTemp As String = modXMLGlobal.cXML.Enclose(Key, strKeyTag)

        Dim strValue As String = ""

        If TypeOf mvarValue Is String Then
            strValue = modXMLGlobal.cXML.EncloseString(CStr(mvarValue), strValTag)
        ElseIf TypeOf mvarValue Is Boolean Then
            strValue = modXMLGlobal.cXML.EncloseBool(CBool(mvarValue), strValTag)
        ElseIf TypeOf mvarValue Is Date Then
            strValue = modXMLGlobal.cXML.EncloseDate(CDate(mvarValue), strValTag)
        ElseIf TypeOf mvarValue Is System.Drawing.Color Then
            strValue = modXMLGlobal.cXML.EncloseColour(CType(mvarValue, System.Drawing.Color), strValTag)
        Else
            ' Numbers are written as they are, the way the Extract* calls of CreateFromXML read them.
            strValue = modXMLGlobal.cXML.Enclose(CStr(mvarValue), strValTag)
        End If

        Return strTemp & strValue

    End Function

End Class
End Namespace
