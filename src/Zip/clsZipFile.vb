Imports System.IO.Compression

Namespace LibLorbeto.Zip
Public Class clsZipFile

    ''' <summary>
    ''' Create zip file from a file.
    ''' </summary>
    ''' <param name="Zipfile"></param>
    ''' <param name="FileToZip"></param>
    ''' <param name="RootFolder"></param>
    ''' <returns></returns>
    Public Function Zip(ByVal Zipfile As String, ByVal FileToZip As String, ByVal RootFolder As String) As Boolean

        ' If Zipfile already exists it is updated rather than replaced.
        Dim cZip As New clsZip(Zipfile)

        Try

            ' A missing FileToZip is skipped, so the result can be True with nothing added.
            cZip.AddEntry(FileToZip, RootFolder)

            Return cZip.MakeZipFile

        Catch ex As Exception
            Throw ex
        End Try

    End Function

End Class
End Namespace
