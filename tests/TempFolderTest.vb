' A temporary folder for the files a test makes, removed after each test.
Public MustInherit Class TempFolderTest
    Implements IDisposable
    Protected ReadOnly Dir As String = Directory.CreateTempSubdirectory("liblorbeto").FullName

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Dir, True)
    End Sub
End Class
