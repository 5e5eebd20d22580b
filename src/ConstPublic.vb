Namespace LibLorbeto
    ''' <summary>
    ''' These are public fields, not constants, so any code can reassign them.
    ''' </summary>
    Public Module ConstPublic

#Region "General"

        ''' <summary>
        ''' Convert.ToChar turns each decimal number into the UTF-16 character with that code. The
        ''' ascii_ group uses codes below 256, while the unicode_ group below uses codes from 8211
        ''' to 8239.
        ''' </summary>
        Public ascii_DblQuote As Char = System.Convert.ToChar(34)
        Public ascii_FancyLeftQuote As Char = System.Convert.ToChar(145)
        Public ascii_FancyRightQuote As Char = System.Convert.ToChar(146)
        Public ascii_FancyLeftQuoteDbl As Char = System.Convert.ToChar(147)
        Public ascii_FancyRightQuoteDbl As Char = System.Convert.ToChar(148)
        Public ascii_MDash As Char = System.Convert.ToChar(151)
        Public ascii_NDash As Char = System.Convert.ToChar(150)

        Public unicode_FancyLeftQuote As Char = System.Convert.ToChar(8216)
        Public unicode_FancyRightQuote As Char = System.Convert.ToChar(8217)
        Public unicode_FancyLeftQuoteDbl As Char = System.Convert.ToChar(8220)
        Public unicode_FancyRightQuoteDbl As Char = System.Convert.ToChar(8221)
        Public unicode_MDash As Char = System.Convert.ToChar(8212)
        Public unicode_NDash As Char = System.Convert.ToChar(8211)
        Public unicode_NBSP As Char = System.Convert.ToChar(8239)
        Public unicode_Bullet As Char = System.Convert.ToChar(8226)

#End Region

    End Module
End Namespace
