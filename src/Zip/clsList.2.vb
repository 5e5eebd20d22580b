' Reads the entry names of an existing zip archive into a collection. If opening or reading fails,
' it returns whatever was gathered instead of throwing.
#Region "IMPORTS"


Imports System.IO
Imports System.IO.Compression

#End Region
Namespace LibLorbeto.Zip
Public Class clsList


    Public Sub New()

    End Sub

    Public Function ListFilesInZip(ByVal ZipFile As String) As clsCollection(Of String)

        Dim cFiles As New clsCollection(Of String)

        Try

            Dim fs As Stream = File.Open(ZipFile, FileMode.Open, FileAccess.Read, FileShare.Read)
            Dim cZip As New ZipArchive(fs, ZipArchiveMode.Read)

            Dim zfe As ZipArchiveEntry

            For Each zfe In cZip.Entries
                ' FullName keeps the folder path inside the archive, and folder entries are listed
                ' as well.
                cFiles.Add(zfe.FullName)
            Next

            fs.Close()
            Return cFiles

        Catch ex As Exception
            Return cFiles
        End Try

    End Function

End Class
End Namespace
