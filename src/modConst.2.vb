' Holds the Boolean words upper-cased, "FALSE" and "TRUE", for assembly-wide use.
Option Strict On
Option Explicit On
Option Infer Off

Namespace LibLorbeto
Friend Module modConst
    Public FalseStr As String = Convert.ToString(False).ToUpper
    Public TrueStr As String = Convert.ToString(True).ToUpper
End Module
End Namespace
