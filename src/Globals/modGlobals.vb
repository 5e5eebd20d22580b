Namespace LibLorbeto.Globals
''' <summary>
''' The shared instances the library's routines use. The shared clsXml is cXML in modXMLGlobal.
''' </summary>
Public Module modGlobals
    Public cLog As New clsLog
    ''' <summary>
    ''' The "VB6" (ANSI, code page 1252) text encoding; the code-pages provider is registered first.
    ''' </summary>
    Public VB6TextEncoding As Text.Encoding = CodePage1252()
    Public cFile As New clsFile
    Public cText As New clsText
    Public cRTF As New clsRTF
    Public cHTML As New clsHTML
    Public cSettings As New clsSettings
    Public cSpell As New Spell.clsSpell
    Public cWWW As New clsWWW
    Public cEncrypt As New clsEncrypt
    Public cDecrypt As New clsDecrypt

    Private Function CodePage1252() As Text.Encoding
        Text.Encoding.RegisterProvider(Text.CodePagesEncodingProvider.Instance)
        Return Text.Encoding.GetEncoding(1252)
    End Function
End Module
End Namespace
