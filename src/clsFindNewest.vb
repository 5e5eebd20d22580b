Imports System.Collections
Imports LibLorbeto.SJFile

Namespace LibLorbeto
Public Class clsFindNewest
    Implements IEnumerable

    Private cFile As New clsFile
    ''' <summary>
    ''' Names accepted by any earlier call stay here until Clear. The newest file is always picked
    ''' from this whole set, not just from the current folder listing.
    ''' </summary>
    Private colSeenFiles As New clsCollection(Of String)
    ''' <summary>
    ''' Holds the latest folder listing after filtering. AllFiles and the enumerator expose it, and
    ''' both Find calls clear it first.
    ''' </summary>
    Private coltemp As New clsCollection(Of String)

    Public ReadOnly Property AllFiles() As clsCollection(Of String)
        Get
            Return coltemp
        End Get
    End Property

    ''' <summary>
    ''' Resets both lists, so the next call treats every file as unseen again.
    ''' </summary>
    Public Sub Clear()
        colSeenFiles.Clear()
        coltemp.Clear()
    End Sub

    Public Function FindNewestFile(strImportFolder As String, Prefix As String, FileExtensions As String, Force As Boolean, WithOpenFiles As Boolean) As String

        coltemp.Clear()

        cFile.FillFiles(strImportFolder, FileExtensions, coltemp)

        ' Walks backward so that removing item n does not shift the indexes still to visit. The
        ' indexes run from Count down to 1.
        For n = coltemp.Count To 1 Step -1
            If Not coltemp.Item(n).StartsWith(Prefix) Then
                coltemp.Remove(n)
            End If
        Next

        Return MostRecentFile(coltemp, strImportFolder, Force, WithOpenFiles)

    End Function

    Public Function MostRecentFile(colFilenames As clsCollection(Of String), strImportFolder As String, Force As Boolean, WithOpenFiles As Boolean) As String

        Dim strItem As String
        Dim FoundNew As Boolean
        Dim strBest As String
        Dim BestDate As Date

        ' The Contains check keeps the keyed Add from ever seeing a name twice. A file rejected
        ' now is checked again on the next call.
        For Each strItem In colFilenames
            If Not colSeenFiles.Contains(strItem) Then
                ' With WithOpenFiles, only the open-size test decides. Otherwise a file with size
                ' passes, and an empty file passes only if it is reported closed.
                If WithOpenFiles Then
                    If cFile.FileSizeWhenOpen(IO.Path.Combine(strImportFolder, strItem)) > 0 Then
                        'this one has something. 
                        colSeenFiles.Add(strItem, strItem)
                        FoundNew = True
                    End If
                ElseIf cFile.Filesize(IO.Path.Combine(strImportFolder, strItem)) > 0 Then
                    'this one has never been seen before, but it was never open
                    'and has size. 
                    colSeenFiles.Add(strItem, strItem)
                    FoundNew = True
                ElseIf cFile.FileIsClosed(IO.Path.Combine(strImportFolder, strItem)) Then
                    colSeenFiles.Add(strItem, strItem)
                    FoundNew = True
                End If
            End If
        Next strItem

        ' Stays empty when this call accepted no new file and Force is False, or when nothing has
        ' been seen, so the caller gets an empty string.
        strBest = ""

        ' Force returns the newest of all seen files even when this call added none.
        If FoundNew Or Force Then
            For Each strItem In colSeenFiles
                If strBest = "" Then
                    strBest = strItem
                    BestDate = cFile.FileDate(IO.Path.Combine(strImportFolder, strBest))
                ElseIf cFile.FileDate(IO.Path.Combine(strImportFolder, strItem)) > BestDate Then
                    strBest = strItem
                    BestDate = cFile.FileDate(IO.Path.Combine(strImportFolder, strBest))
                End If
            Next strItem

        End If

        Return strBest

    End Function
    Public Function FindNewestContaining(strImportFolder As String, Prefix As String, FileExtensions As String, Force As Boolean, MustContain As String) As String
        Dim strItem As String
        Dim FoundNew As Boolean

        Dim strBest As String
        Dim BestDate As Date

        coltemp.Clear()

        cFile.FillFiles(strImportFolder, FileExtensions, coltemp)

        ' Removes backward in the same way. A name stays only if it both starts with Prefix and
        ' contains MustContain.
        For n = coltemp.LastIndex To coltemp.FirstIndex Step -1
            strItem = coltemp.Item(n)
            If Not strItem.StartsWith(Prefix) Then
                coltemp.Remove(n)
            ElseIf Not strItem.Contains(MustContain) Then
                coltemp.Remove(n)
            End If
        Next

        For Each strItem In coltemp
            If Not colSeenFiles.Contains(strItem) Then
                ' Unlike MostRecentFile, only a nonzero size admits a file here, with no open or
                ' closed test.
                If cFile.Filesize(IO.Path.Combine(strImportFolder, strItem)) > 0 Then
                    'this one has never been seen before, but it was never open
                    'and has size. 
                    colSeenFiles.Add(strItem, strItem)
                    FoundNew = True
                End If
            End If
        Next strItem

        strBest = ""

        ' Picks the best file the same way as MostRecentFile, over every seen file, including
        ' names admitted by earlier calls with other filters.
        If FoundNew Or Force Then
            For Each strItem In colSeenFiles
                If strBest = "" Then
                    strBest = strItem
                    BestDate = cFile.FileDate(IO.Path.Combine(strImportFolder, strBest))
                ElseIf cFile.FileDate(IO.Path.Combine(strImportFolder, strItem)) > BestDate Then
                    strBest = strItem
                    BestDate = cFile.FileDate(IO.Path.Combine(strImportFolder, strBest))
                End If
            Next strItem

        End If

        Return strBest

    End Function


    ''' <summary>
    ''' Enumerates the latest filtered listing, not the seen set.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return coltemp.GetEnumerator()
    End Function

End Class
End Namespace
