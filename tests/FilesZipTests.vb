Imports System.IO.Compression

''' <summary>
''' Exercises clsFile's text, listing and path calls, the newest-file finder and both zip class
''' families, all on files made under Dir.
''' </summary>
Public Class FilesZipTests
    Inherits TempFolderTest
    Private ReadOnly F As New clsFile

    ''' <summary>
    ''' Writes Content, by default the single character "x", to Name under Dir, creating its folders
    ''' first, and returns the full path.
    ''' </summary>
    Private Function MakeFile(Name As String, Optional Content As String = "x") As String
        Dim p = Path.Combine(Dir, Name)
        Directory.CreateDirectory(Path.GetDirectoryName(p))
        File.WriteAllText(p, Content)
        Return p
    End Function

    <Fact>
    Public Sub TextFilesInTheirEncodings()
        Dim ansi = Path.Combine(Dir, "ansi.txt"), uni = Path.Combine(Dir, "uni.txt"), text As String = ""
        ' VB6TextEncoding writes one byte per character, so "café" takes four bytes, é among them.
        Assert.True(F.WriteTextFile(ansi, "café" & vbCrLf & "two", VB6TextEncoding))
        Assert.Equal({&H63, &H61, &H66, &HE9}, File.ReadAllBytes(ansi).Take(4).Select(Function(b) CInt(b)).ToArray)
        ' The forced ASCII read restores é and the CrLf.
        Assert.True(F.ReadAsciiForced(ansi, text)) : Assert.Equal("café" & vbCrLf & "two", text)
        Assert.True(F.WriteUnicodeForced(uni, "ĳ€"))
        ' The Unicode text comes back through the auto-detecting, general and forced readers
        ' alike.
        Assert.True(F.ReadTextAuto(uni, text, False)) : Assert.Equal("ĳ€", text)
        Assert.True(F.LoadTextFile(uni, text)) : Assert.Equal("ĳ€", text)
        Assert.Equal("ĳ€", F.ReadUnicodeForcedF(uni))
        Assert.True(F.WriteAsciiForced(ansi, "one" & vbCrLf & "two" & vbCrLf))
        ' The trailing CrLf survives a write and a read unchanged.
        Assert.True(F.ReadTextFile(ansi, text, False)) : Assert.Equal("one" & vbCrLf & "two" & vbCrLf, text)
        Assert.True(F.AppendToTextFile(ansi, "three"))
        ' Blank entries are filtered because a trailing line break may give an empty element;
        ' "three" follows the existing CrLf as a third line.
        Assert.Equal({"one", "two", "three"}, F.TextFileIntoArray(ansi).Where(Function(l) l <> "").ToArray)
        Assert.Equal(3, F.TextFileIntoCollection(ansi, False).Count)
        Assert.True(F.AppendToUnicodeFile(uni, "ß"))
        ' The appended text starts right after "ĳ€", which had no line break, and ends with a
        ' CrLf.
        Assert.Equal("ĳ€ß" & vbCrLf, F.ReadUnicodeForcedF(uni))
        Dim col As New clsCollection(Of String)
        col.Add("a") : col.Add("b")
        ' The file is rewritten with one item a line, replacing its earlier content.
        F.WriteCollectionToFile(ansi, col)
        Assert.Equal({"a", "b"}, File.ReadAllLines(ansi).Where(Function(l) l <> "").ToArray)
    End Sub

    <Fact>
    Public Sub HousekeepingListingAndPaths()
        ' Files sit at three depths: a.txt and b.doc in Dir, c.txt in sub, d.txt in sub/deeper.
        Dim a = MakeFile("a.txt"), doc = MakeFile("b.doc"), sub1 = MakeFile("sub/c.txt"), deep = MakeFile("sub/deeper/d.txt")
        Dim found As New clsCollection(Of String)
        ' An extension list without "*." keeps its first extension.
        F.FillFiles(Dir, "txt;doc", found)
        ' Only names come back, without their folder.
        Assert.Equal({"a.txt", "b.doc"}, found.OrderBy(Function(s) s).ToArray)
        found = New clsCollection(Of String)
        F.FillFilesRecursed(Dir, "*.txt", found)
        ' Recursing finds a.txt, c.txt and d.txt, but not b.doc.
        Assert.Equal(3, found.Count)
        found = New clsCollection(Of String)
        F.FillFilesAfterDate(Dir, "", found, Date.Now.AddDays(-1))
        ' An empty pattern takes every file, but without recursion only the two at the top.
        Assert.Equal(2, found.Count)
        found = New clsCollection(Of String)
        F.FillFilesBeforeDateRecursed(Dir, "", found, Date.Now.AddDays(-1))
        ' Every file was just made, so none is older than a day, even when recursing.
        Assert.Equal(0, found.Count)
        Dim folders As New clsCollection(Of String)
        Assert.True(F.FillFolders(Dir, folders))
        ' The search runs only under sub, so a.txt in Dir is missed.
        Assert.False(F.FileExistsRecursed(Path.Combine(Dir, "sub"), "a.txt"))
        ' Folders come back as names ending in the separator.
        Assert.Equal({"sub" & Path.DirectorySeparatorChar}, folders.ToArray)
        Assert.True(F.FillFoldersRecursed(Dir, "sub", folders))
        ' The earlier "sub" entry is gone, so the collection is refilled rather than appended to,
        ' and only sub's direct folders are listed.
        Assert.Equal({"deeper" & Path.DirectorySeparatorChar}, folders.ToArray)
        Assert.True(F.CopyFile(a, Path.Combine(Dir, "copy.txt")))
        Assert.True(F.MoveFile(Path.Combine(Dir, "copy.txt"), Path.Combine(Dir, "moved.txt")))
        Assert.True(F.FileExists(Path.Combine(Dir, "moved.txt")))
        ' One byte, from MakeFile's default content.
        Assert.Equal(1, F.Filesize(a))
        Assert.True(F.FileDate(a) > Date.Now.AddMinutes(-5))
        ' The wildcard erases a.txt and moved.txt but leaves b.doc.
        Assert.True(F.EraseFile(Path.Combine(Dir, "*.txt")))
        Assert.False(F.FileExists(a))
        Assert.True(F.FileExists(doc))
        ' Both missing folder levels are made at once.
        Assert.True(F.MkMissingDir(Path.Combine(Dir, "new", "one")))
        Assert.True(F.FolderExists(Path.Combine(Dir, "new", "one")))
        ' With True a folder holding files and subfolders is erased.
        Assert.True(F.EraseFolder(Path.Combine(Dir, "sub"), True))
        Assert.False(F.FolderExists(Path.Combine(Dir, "sub")))
        ' The trim allows for a trailing slash on the returned path.
        Assert.Equal("/x/y", F.PathOnly("/x/y/z.txt").TrimEnd("/"c))
        Assert.Equal("z.txt", F.FileOnly("/x/y/z.txt"))
        Assert.Equal("txt", F.ExtOnly("/x/y/z.txt"))
        Assert.Equal("z", F.FileOnly(F.FileWithoutExt("/x/y/z.txt")))
        Assert.Equal("/x/", F.AddSlashIfMissing("/x"))
        ' Only the drive letter and its colon go.
        Assert.Equal("\Docs\a.txt", F.RemoveDrive("C:\Docs\a.txt"))
        ' The colon becomes a space.
        Assert.Equal("a b", F.CleanStringF("a:b"))
    End Sub

    <Fact>
    Public Sub NewestFileAndSnapshot()
        Dim finder As New clsFindNewest
        MakeFile("imp_1.csv", "1")
        ' The finder remembers what it returned, so one instance is used across the calls.
        Assert.Equal("imp_1.csv", finder.FindNewestFile(Dir, "imp_", "csv", False, False))
        ' A file already seen is no new file.
        Assert.Equal("", finder.FindNewestFile(Dir, "imp_", "csv", False, False))
        ' The pause gives imp_2.csv a later time than imp_1.csv.
        Threading.Thread.Sleep(20)
        MakeFile("imp_2.csv", "2")
        MakeFile("other.csv", "3")
        ' other.csv lacks the prefix, so imp_2.csv is the newest match.
        Assert.Equal("imp_2.csv", finder.FindNewestFile(Dir, "imp_", "csv", False, True))
        ' With True the snapshot holds the content, here one byte.
        Dim snap As New clsFileType(Path.Combine(Dir, "imp_2.csv"), True)
        Assert.Equal("imp_2.csv", snap.strFilenameOnly)
        Assert.Equal(1, snap.lFileSize)
        Assert.Equal({CByte(AscW("2"))}, snap.strContent)
        ' Without content the name is still filled.
        Assert.Equal("imp_2.csv", New clsFileType(Path.Combine(Dir, "imp_2.csv"), False).strFilenameOnly)
    End Sub

    <Fact>
    Public Sub ZipUpdateAndUnzip()
        Dim src = Path.Combine(Dir, "src"), zipName = Path.Combine(Dir, "out", "a.zip")
        MakeFile("src/one.txt", "first")
        MakeFile("src/docs/two.txt", "second")
        Dim z As New clsZip(zipName)
        ' Adds every .txt under src, recursing, with names relative to src, so two.txt is stored
        ' as docs/two.txt.
        z.AddEntries(src, "txt", src, True)
        Assert.True(z.MakeZipFile)
        MakeFile("src/one.txt", "changed")
        ' A second clsZip on the same name updates the archive: one.txt is replaced and
        ' docs/two.txt kept, as the listing below shows.
        Dim upd As New clsZip(zipName)
        upd.AddEntry(Path.Combine(src, "one.txt"), src)
        Assert.True(upd.MakeZipFile)
        ' three.txt, named relative to Dir, lands at the archive root.
        Assert.True(New clsZipFile().Zip(zipName, MakeFile("three.txt", "3"), Dir))
        Dim unz As New clsUnZip(zipName)
        Assert.Equal({"docs/two.txt", "one.txt", "three.txt"}, unz.FileNamesWithForwardSlashes.OrderBy(Function(s) s).ToArray)
        ' The entry's folder is recreated under the target.
        Assert.True(unz.UnPack("docs/two.txt", Path.Combine(Dir, "one")))
        Assert.Equal("second", File.ReadAllText(Path.Combine(Dir, "one", "docs", "two.txt")))
        Assert.True(unz.UnPack({"one.txt", "three.txt"}, Path.Combine(Dir, "two")))
        ' The unpacked one.txt holds the updated text.
        Assert.Equal("changed", File.ReadAllText(Path.Combine(Dir, "two", "one.txt")))
        Assert.Equal("3", New clsUnzipToString().UnzipToString(zipName, "three.txt"))
        ' A listed archive is not held open, nor one refused for its password.
        Assert.ThrowsAny(Of Exception)(Function() New clsUnZip(zipName, "pw"))
        Assert.True(New clsZipFile().Zip(zipName, MakeFile("four.txt", "4"), Dir))
    End Sub

    <Fact>
    Public Sub UnPackAllTakesFolderEntries()
        Dim zipName = Path.Combine(Dir, "f.zip")
        Using za = ZipFile.Open(zipName, ZipArchiveMode.Create)
            za.CreateEntry("docs/")
            Using w As New StreamWriter(za.CreateEntry("docs/a.txt").Open())
                w.Write("A")
            End Using
        End Using
        ' Both UnZip classes unpack the explicit folder entry and the file beneath it.
        Assert.True(New clsUnZip(zipName).UnPackAll(Path.Combine(Dir, "x")))
        Assert.Equal("A", File.ReadAllText(Path.Combine(Dir, "x", "docs", "a.txt")))
        Assert.True(New LibLorbeto.Zip.clsUnZip(zipName).UnPackAll(Path.Combine(Dir, "y")))
        Assert.Equal("A", File.ReadAllText(Path.Combine(Dir, "y", "docs", "a.txt")))
    End Sub

    <Fact>
    Public Sub ZipBackupListAndDelete()
        Dim files As New clsCollection(Of String)
        files.Add(MakeFile("w/a.txt", "a"))
        files.Add(MakeFile("w/b/c.txt", "c"))
        Dim zipName = Path.Combine(Dir, "bak", "backup.zip")
        Dim bak As New LibLorbeto.Zip.clsBackup
        ' Names are stored relative to w, so c.txt keeps its b folder.
        Assert.True(bak.BackupToZip(files, zipName, Path.Combine(Dir, "w")))
        ' LatestBackupFile gives the path of the archive just written.
        Assert.Equal(zipName, bak.LatestBackupFile)
        ' An empty file list writes nothing and returns False.
        Assert.False(bak.BackupToZip(New clsCollection(Of String), Path.Combine(Dir, "none.zip"), Dir))
        Dim list As New LibLorbeto.Zip.clsList
        Assert.Equal({"a.txt", "b/c.txt"}, list.ListFilesInZip(zipName).OrderBy(Function(s) s).ToArray)
        Dim u As New LibLorbeto.Zip.clsUnzipToString
        Assert.Equal("c", u.UnzipToString(zipName, "b/c.txt"))
        Assert.Equal({CByte(AscW("a"))}, u.UnzipToBytes(zipName, "a.txt"))
        ' A missing entry raises FileNotFoundException from UnzipToBytes.
        Assert.Throws(Of FileNotFoundException)(Function() u.UnzipToBytes(zipName, "nope"))
        ' An entry that is missing, or a password, leaves the archive closed for the writes below.
        Assert.ThrowsAny(Of Exception)(Function() u.UnzipToString(zipName, "nope"))
        Assert.ThrowsAny(Of Exception)(Function() New LibLorbeto.Zip.clsUnZip(zipName, "pw"))
        Dim vz As New LibLorbeto.Zip.clsZip(zipName)
        ' With False only a.txt at the top of w is added, not b/c.txt.
        vz.AddEntries(Path.Combine(Dir, "w"), "txt", Path.Combine(Dir, "w"), False)
        Assert.True(vz.MakeZipFile)
        ' d.txt joins at the root, named relative to w.
        Assert.True(New LibLorbeto.Zip.clsZipFile().Zip(zipName, MakeFile("w/d.txt", "d"), Path.Combine(Dir, "w")))
        Dim listed As New LibLorbeto.Zip.clsUnZip(zipName)
        Assert.True(listed.UnPack("d.txt", Path.Combine(Dir, "u")))
        Assert.Equal("d", File.ReadAllText(Path.Combine(Dir, "u", "d.txt")))
        ' Deleting b/c.txt by name leaves a.txt and d.txt.
        Call New LibLorbeto.Zip.clsDelete().DeleteFromZip(zipName, "b/c.txt")
        Assert.Equal({"a.txt", "d.txt"}, list.ListFilesInZip(zipName).OrderBy(Function(s) s).ToArray)
    End Sub
End Class
