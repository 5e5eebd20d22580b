' Library-wide constants: -1 sentinels, tab strings and a culture-aware case-insensitive
' comparison, alongside an internet state enumeration.
Namespace LibLorbeto

Public Enum InternetState
    Ready
    Busy
    Errored
    Progress
    Finished
End Enum

Public Module CommonGlobals

    ''' <summary>
    ''' All three sentinels equal -1, so the value alone cannot show which one a caller meant.
    ''' </summary>
    Public Const NOT_FOUND As Integer = -1

    Public Const NOT_SET As Integer = -1
    Public Const NoID As Integer = -1

    Public Const TwoTabs As String = vbTab & vbTab
    Public Const ThreeTabs As String = vbTab & vbTab & vbTab

    ''' <summary>
    ''' The comparison the markup routines pass to String.IndexOf.
    ''' </summary>
    Public Const IgnoreCase As StringComparison = StringComparison.CurrentCultureIgnoreCase


End Module
End Namespace
