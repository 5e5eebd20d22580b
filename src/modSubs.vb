' Reports the platform's path separator, inferred from how Path.Combine joins two names.
Imports System.IO

Namespace LibLorbeto
Module modSubs

    Function SEPCHAR() As String
        Dim s As String = Path.Combine("1", "2")
        ' Any separator other than a backslash is reported as a forward slash.
        If Not s.Contains("\") Then
            SEPCHAR = "/"
        Else
            SEPCHAR = "\"
        End If
    End Function

End Module
End Namespace
