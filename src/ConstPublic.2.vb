Namespace LibLorbeto
Public Module ConstPublic

    Public ascii_DblQuote As Char = Convert.ToChar(34)                                  'Double quote
    Public ascii_FancyLeftQuote As Char = Convert.ToChar(145)                           'Fancy left quote
    Public ascii_FancyRightQuote As Char = Convert.ToChar(146)                          'Fancy right quote
    Public ascii_FancyLeftQuoteDbl As Char = Convert.ToChar(147)                        'Fancy left double quote
    Public ascii_FancyRightQuoteDbl As Char = Convert.ToChar(148)                       'Fancy right double quote
    Public ascii_MDash As Char = Convert.ToChar(151)                                    'Mdash
    Public ascii_NDash As Char = Convert.ToChar(150)                                    'Ndash

    Public unicode_FancyLeftQuote As Char = Convert.ToChar(8216)                        'Fancy left quote
    Public unicode_FancyRightQuote As Char = Convert.ToChar(8217)                       'Fancy right quote
    Public unicode_FancyLeftQuoteDbl As Char = Convert.ToChar(8220)                     'Fancy left double quote
    Public unicode_FancyRightQuoteDbl As Char = Convert.ToChar(8221)                    'Fancy right double quote
    Public unicode_MDash As Char = Convert.ToChar(8212)                                 'Mdash
    Public unicode_NDash As Char = Convert.ToChar(8211)                                 'Ndash
    Public unicode_NBSP As Char = Convert.ToChar(8239)                                  'Narrow non-breaking space
    Public unicode_Bullet As Char = Convert.ToChar(8226)                                'Standard bullet character


End Module
End Namespace
