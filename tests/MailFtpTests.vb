Imports System.Collections.ObjectModel
Imports LibLorbeto.Mail

' The SMTP and FTP servers run on 127.0.0.1, started by .ci/run (see the README), which passes their
' ports and folders in LIBLORBETO_* variables.
Public Class MailFtpTests
    Inherits TempFolderTest

    ''' <summary>
    ''' Reads LIBLORBETO_&lt;Name&gt; from the environment and fails the calling test at once with a
    ''' pointer to the README when the variable is missing or empty, so an unstarted server shows up
    ''' as this message rather than as a refused connection deeper in the test.
    ''' </summary>
    Private Shared Function Setting(Name As String) As String
        Dim value = Environment.GetEnvironmentVariable("LIBLORBETO_" & Name)
        Assert.False(String.IsNullOrEmpty(value), "LIBLORBETO_" & Name & " is not set: start the servers as the README says")
        Return value
    End Function

    <Fact>
    Public Sub AccountsAndServersKeptOnDisk()
        Dim accounts As New clsAccounts(Dir)
        ' The password holds & and <, characters that must be escaped when the server list is
        ' written as XML; the reload below checks that it comes back unchanged.
        Dim pop As New clsServer("pop.example.org", 995, True, True) With {.Title = "Home", .Username = "ann@example.org", .Password = "p&ss<1>"}
        Assert.True(modLibMailSubs.AddUpdatePOP3(pop))
        Dim smtp As New clsServer("smtp.example.org", 587) With {.Title = "Out", .Username = "ann", .Password = "secret"}
        Assert.True(modLibMailSubs.AddUpdateSMTP(smtp))
        For Each t In {"First", "Second", "Third"}
            ' Second is saved with CheckAcc off, which is why the active-account walk after the
            ' reload goes from First straight to Third.
            Assert.True(accounts.AddReplace(New clsAccount With {.Title = t, .POPID = pop.ID, .SMTPID = smtp.ID, .CheckAcc = t <> "Second"}))
        Next
        Dim third = accounts.AccountByTitle("Third")
        accounts.MoveToTop(third.ID)
        Assert.Equal("Third", accounts.FirstAccount.Title)
        ' Moving Third to the top and back again, and then asking to move the unknown ID "99"
        ' either way, must leave the original order, which the next assertion checks.
        accounts.MoveToBottom(third.ID)
        accounts.MoveToTop("99")
        accounts.MoveToBottom("99")
        Assert.Equal({"First", "Second", "Third"}, accounts.Cast(Of clsAccount).Select(Function(a) a.Title).ToArray)
        Assert.True(accounts.SaveAccounts())
        ' Neither the SMTP password nor the POP3 username may appear as plain text in the saved
        ' files.
        Assert.DoesNotContain("secret", File.ReadAllText(Path.Combine(Dir, "SMTP.xml")))
        Assert.DoesNotContain("ann@example.org", File.ReadAllText(Path.Combine(Dir, "POP3.xml")))

        Dim loaded As New clsAccounts(Dir)
        Assert.True(loaded.LoadAccounts())
        ' The server lists are loaded on their own, apart from the accounts, before the lookups by
        ' ID and title below.
        Assert.True(cPOP3Servers.LoadServers())
        Assert.Equal(3, loaded.Count)
        Dim first = loaded.FirstActiveAccount
        Assert.Equal("First", first.Title)
        Assert.Equal("Third", loaded.NextActiveAccount(first.ID).Title)
        ' Asking for the account after the last active one gives an account whose ID is -1 rather
        ' than Nothing.
        Assert.Equal(-1, loaded.NextActiveAccount(loaded.AccountByTitle("Third").ID).ID)
        Assert.Equal("p&ss<1>", first.POP3Server.Password)
        Assert.Equal("ann@example.org", modLibMailSubs.POP3ServerByTitle("Home").Username)
        Assert.Equal(587, modLibMailSubs.SMTPServer(smtp.ID).Port)
        ' TitleAndUser joins the title and the username as "Title (Username)".
        Assert.Equal("Home (ann@example.org)", modLibMailSubs.POP3Server(pop.ID).TitleAndUser)
        loaded.Delete(first.ID)
        Assert.Equal(2, loaded.Count)
        Assert.True(modLibMailSubs.DeleteSMTPServer(smtp.ID))
        Assert.Empty(modLibMailSubs.SMTPServers())
    End Sub

    <Fact>
    Public Sub SendMailThroughSmtp()
        Dim attachment = Path.Combine(Dir, "notes.txt")
        File.WriteAllText(attachment, "attached text")
        Dim files As New clsCollection(Of String)
        files.Add(attachment)
        ' A fresh GUID in the subject keeps mail logged by earlier runs from satisfying the
        ' checks.
        Dim subject = "Test " & Guid.NewGuid.ToString("N")
        Assert.True(New clsSendMailDotNet().SendMail("127.0.0.1", Setting("SMTP_PORT"), False, "", "", "Ann", "ann@example.org", "", "bob@example.org", subject, "Hello Bob", files))
        Dim received As String = ""
        ' The server writes its log on its own schedule, so the log is re-read up to 100 times at
        ' 100 ms, about ten seconds, until both the subject and the attachment name appear; the
        ' assertions after the loop run either way.
        For i = 1 To 100
            received = File.ReadAllText(Setting("SMTP_LOG"))
            If received.Contains(subject) AndAlso received.Contains("notes.txt") Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Assert.Contains("Subject: " & subject, received)
        Assert.Contains("bob@example.org", received)
        Assert.Contains("notes.txt", received)
    End Sub

    <Fact>
    Public Async Function ComposeMailOnTheDevice() As Task
        Dim attachment = Path.Combine(Dir, "draft.txt")
        File.WriteAllText(attachment, "x")
        Dim shown As New StringWriter
        Dim before = Console.Out
        ' The composer's output is read from the console, so standard output is redirected into a
        ' StringWriter; the Finally puts the old writer back even when a call throws, so later
        ' tests do not write into it.
        Console.SetOut(shown)
        Try
            Await New SendEmail().AsyncPopulateAndSendEmail("Hi", "Body text", New List(Of String) From {"a@example.org"})
            ' The second attachment does not exist; the expected output leaves it out rather than
            ' the call failing.
            Await New SendEmail().AsyncPopulateAndSendEmail("With file", "More", New List(Of String) From {"b@example.org"}, New List(Of String) From {attachment, Path.Combine(Dir, "missing.txt")})
        Finally
            Console.SetOut(before)
        End Try
        Dim text = shown.ToString
        Assert.Contains("Subject: Hi", text)
        Assert.Contains("To: a@example.org", text)
        Assert.Contains("Body text", text)
        Assert.Contains("Attachment: draft.txt", text)
        Assert.DoesNotContain("missing.txt", text)
    End Function

    <Fact>
    Public Sub FtpTransfers()
        Dim root = Setting("FTP_ROOT")
        ' A GUID-named folder is made directly in the server's root on disk, so each run uploads
        ' into its own empty target that the server already sees.
        Dim remote = "up" & Guid.NewGuid.ToString("N")
        Directory.CreateDirectory(Path.Combine(root, remote))
        Dim local = Path.Combine(Dir, "a.txt")
        File.WriteAllText(local, "hello ftp")
        File.WriteAllText(Path.Combine(Dir, "b.txt"), "second")
        Dim ftp As New clsFTPFluent
        Dim progress As Integer
        ' Only the number of progress events matters here; the handler ignores its arguments.
        AddHandler ftp.TransferProgress, Sub(b, p, n, c, l) progress += 1
        Assert.True(ftp.OpenConnection("127.0.0.1", CInt(Setting("FTP_PORT")), Setting("FTP_USER"), Setting("FTP_PASSWORD"), False))
        ftp.SetTransferBinary(True)
        Assert.True(ftp.UploadFile(local, "/" & remote))
        Assert.Equal("hello ftp", File.ReadAllText(Path.Combine(root, remote, "a.txt")))
        ' 9 is the length of "hello ftp".
        Assert.Equal(9, ftp.GetFileSize("/" & remote & "/a.txt"))
        Assert.True(ftp.SetFTPDirectory("/" & remote))
        Assert.True(ftp.UploadFiles(New Collection(Of FileInfo) From {New FileInfo(Path.Combine(Dir, "b.txt"))}, "/" & remote))
        ' The local "down" folder does not exist yet, so this download succeeding shows
        ' DownloadFile making the target folder.
        Assert.True(ftp.DownloadFile("/" & remote & "/b.txt", Path.Combine(Dir, "down", "b.txt")))
        Assert.Equal("second", File.ReadAllText(Path.Combine(Dir, "down", "b.txt")))
        Assert.True(ftp.DownloadFolder(Path.Combine(Dir, "mirror"), "/" & remote, True))
        Assert.True(File.Exists(Path.Combine(Dir, "mirror", "a.txt")))
        Assert.True(progress > 0)
        ' A transfer that fails on an open connection says so, not "Not connected".
        Assert.False(ftp.UploadFiles(New Collection(Of FileInfo), "/" & remote))
        Assert.Equal("Failed to upload files to /" & remote & "/", ftp.MessageString)
        ftp.SetTransferASCII(True)
        ' This upload passes no remote path, comes after SetFTPDirectory, and is expected to
        ' succeed in ASCII mode too.
        Assert.True(ftp.UploadFile(local))
        ftp.CloseConnection()
        ' Once the connection is closed, uploads fail and MessageString reads "Not connected".
        Assert.False(ftp.UploadFile(local))
        Assert.Equal("Not connected", ftp.MessageString)
        ' A refused login leaves the client unconnected too.
        Dim refused As New clsFTPFluent
        Assert.False(refused.OpenConnection("127.0.0.1", CInt(Setting("FTP_PORT")), Setting("FTP_USER"), "wrong", False))
        Assert.False(refused.UploadFile(local))
        Assert.Equal("Not connected", refused.MessageString)
    End Sub
End Class
