' Zips one file into the named archive under the given root folder through clsZip, creating the
' archive or updating it.
Imports LibLorbeto

Namespace LibLorbeto
Public Class clsZipFile
    Public Function Zip(ByVal Zipfile As String, ByVal FileToZip As String, ByVal RootFolder As String) As Boolean
        Dim oZip As New clsZip(Zipfile)

        Try
            oZip.AddEntry(FileToZip, RootFolder)
            Return oZip.MakeZipFile

        Catch ex As Exception
            Throw ex
        End Try
    End Function

End Class
End Namespace
