' Lists the full entry names of a zip archive, folder paths included, into a clsCollection. If the
' file cannot be opened or read as a zip, the exception is swallowed and whatever names were
' collected so far are returned.
Imports System.IO
Imports System.IO.Compression

Namespace LibLorbeto.Zip
    Public Class clsList
        Public Function ListFilesInZip(ZipFile As String) As clsCollection(Of String)
            Dim fileList As New clsCollection(Of String)
            Dim zip As ZipArchive
            Dim fs As Stream
            Dim entry As ZipArchiveEntry

            Try
                fs = File.Open(ZipFile, FileMode.Open, FileAccess.Read, FileShare.Read)
                zip = New ZipArchive(fs, ZipArchiveMode.Read)

                For Each entry In zip.Entries
                    fileList.Add(entry.FullName, "", Nothing, Nothing)
                Next
                fs.Close()

                Return fileList
            Catch ex As Exception
                Return fileList
            End Try

        End Function


    End Class
End Namespace
