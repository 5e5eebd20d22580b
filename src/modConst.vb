' Holds upper-case string forms of False and True for reuse.
Namespace LibLorbeto
Module modConst
    Public FalseStr As String = Convert.ToString(False).ToUpper
    Public TrueStr As String = Convert.ToString(True).ToUpper
End Module
End Namespace
