' Stand-in for the desktop's browser, which this machine lacks. The library hands web addresses to
' the desktop, which on Linux runs xdg-open; this program takes that name and records each address
' it is asked to open, one a line, in the file that BROWSER_STAND_IN_LOG names (else on standard
' output). It opens nothing.
Module Program
    Sub Main(Args As String())
        Dim LogFile As String = Environment.GetEnvironmentVariable("BROWSER_STAND_IN_LOG")
        For Each Address As String In Args
            If String.IsNullOrEmpty(LogFile) Then
                Console.WriteLine(Address)
            Else
                IO.File.AppendAllText(LogFile, Address & Environment.NewLine)
            End If
        Next
    End Sub
End Module
