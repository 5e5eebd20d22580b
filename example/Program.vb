Imports LibLorbeto.SJTestSuite

' Runs the library's self-test and prints its report.
Module Program
    Sub Main()
        modTestSuite.RunTestSuite()
        Console.WriteLine(modTestSuite.SBReport.ToString())
        Console.WriteLine("Self-test passed: " & modTestSuite.Passed)
    End Sub
End Module
