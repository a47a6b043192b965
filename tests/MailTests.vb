Imports System.IO
Imports Xunit

''' <summary>
''' Starts the Dovecot POP3 and aiosmtpd SMTP servers of mail-servers.sh once for the mail tests.
''' </summary>
Public Class MailServers
    ''' <summary>
    ''' The tests, and the example program, rely on these ports and on the server reading the
    ''' tester's mailbox from this Maildir.
    ''' </summary>
    Public Const Pop3Port As Integer = 11110
    Public Const SmtpPort As Integer = 12525
    Public Const Maildir As String = "/tmp/galvevik-mail/Maildir"

    ''' <summary>
    ''' Runs the script from the test output folder and waits for it to finish. A nonzero exit code
    ''' throws, so xUnit cannot create the fixture and fails every test of MailTests.
    ''' </summary>
    Public Sub New()
        Using script As Process = Process.Start(New ProcessStartInfo("bash", "mail-servers.sh") With {.UseShellExecute = False, .WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory})
            script.WaitForExit()
            If script.ExitCode <> 0 Then Throw New InvalidOperationException("mail-servers.sh failed")
        End Using
    End Sub
End Class

''' <summary>
''' These tests share the one mailbox, so they stay in one class and run in turn.
''' </summary>
Public Class MailTests
    Implements IClassFixture(Of MailServers)

    ''' <summary>
    ''' xUnit builds a new MailTests for each test, so the new and cur folders are emptied before
    ''' every test. Taking the fixture as a parameter makes the servers start first.
    ''' </summary>
    Public Sub New(ByVal servers As MailServers)
        For Each folder As String In {"new", "cur"}
            For Each file As String In Directory.GetFiles(Path.Combine(MailServers.Maildir, folder))
                System.IO.File.Delete(file)
            Next
        Next
    End Sub

    Private Shared Sub DropMessage(ByVal name As String, ByVal text As String)
        ' A file written straight into new shows up in the mailbox without passing through SMTP.
        System.IO.File.WriteAllText(Path.Combine(MailServers.Maildir, "new", name), text.Replace(vbLf, vbCrLf))
    End Sub

    ''' <summary>
    ''' The optional parameters let one test vary a single thing: the password, the port, or whether
    ''' deletions are committed.
    ''' </summary>
    Private Shared Function OpenInbox(Optional ByVal password As String = "secret", Optional ByVal port As Integer = MailServers.Pop3Port, Optional ByVal update As Boolean = True) As Pop3Client
        Dim pop As New Pop3Client()
        pop.UpdateServer = update
        pop.ServerName = "127.0.0.1"
        pop.Port = port
        pop.UserName = "tester"
        pop.Password = password
        pop.Timeout = 10
        pop.OpenInbox()
        Return pop
    End Function

    Private Shared Function NewSmtpClient(ByVal port As Integer) As SmtpClient
        Dim smtp As New SmtpClient()
        smtp.Server = "127.0.0.1"
        smtp.Port = port
        smtp.Timeout = 10
        smtp.FromAddress = "sender@example.org"
        smtp.ToAddress = "first@example.org"
        smtp.ToAddress = "second@example.org"
        smtp.Subject = "Quarterly report"
        smtp.Body = "The report is attached."
        Return smtp
    End Function

    <Fact>
    Public Sub AMailSentWithSmtpClientIsReadBackWithPop3Client()
        Dim attachment As String = Path.Combine(Path.GetTempPath(), "galvevik-report.txt")
        System.IO.File.WriteAllText(attachment, "figures")
        Dim smtp As SmtpClient = NewSmtpClient(MailServers.SmtpPort)
        ' AddAttachment and Send return 0 on success and -1 on failure.
        Assert.Equal(0, smtp.AddAttachment(attachment))
        Assert.Equal(0, smtp.Send())
        Assert.Equal("Success", smtp.StatusMessage)

        Dim pop As Pop3Client = OpenInbox()
        Assert.Equal(1, pop.MessageCount)
        Assert.True(pop.NextEmail())
        Assert.Equal(1, pop.Position)
        Assert.Equal("sender@example.org", pop.From)
        Assert.Equal("first@example.org, second@example.org", pop.To)
        Assert.Equal("Quarterly report", pop.Subject)
        ' The ten-minute window allows for the time between sending and reading.
        Assert.InRange(pop.Date, DateTime.Now.AddMinutes(-5), DateTime.Now.AddMinutes(5))
        Assert.True(pop.IsMultipart)
        Assert.Contains("The report is attached.", pop.Body)
        ' The attachment's name appears in Body because a multipart Body holds every part.
        Assert.Contains("galvevik-report.txt", pop.Body)
        Assert.False(pop.NextEmail())
        pop.CloseConnection()
    End Sub

    <Fact>
    Public Sub GetEmailReadsEachHeaderOfARawMessageAndMaxLinesCutsItsBody()
        DropMessage("1.raw.galvevik", "Return-Path: <bounce@example.org>
From: Ann <ann@example.org>
To: bob@example.org
Cc: carol@example.org
Reply-To: replies@example.org
Subject: A subject that is
 folded over two lines
Date: Tue, 01 Dec 2026 10:30:00 +0000
Message-ID: <42@example.org>
Organization: GalveVik Testers
X-Mailer: Handwritten 1.0
X-Priority: 1
Content-Language: en-GB
MIME-Version: 1.0
Content-Type: text/plain
Content-Transfer-Encoding: 7bit

First line
.dotted line
Last line
")
        Dim pop As Pop3Client = OpenInbox()
        Assert.True(pop.GetEmail(1))
        Assert.Equal("<bounce@example.org>", pop.ReturnPath)
        Assert.Equal("Ann <ann@example.org>", pop.From)
        Assert.Equal("bob@example.org", pop.To)
        Assert.Equal("carol@example.org", pop.Cc)
        Assert.Equal("replies@example.org", pop.ReplyTo)
        Assert.Equal("A subject that is folded over two lines", pop.Subject)
        Assert.Equal(New DateTime(2026, 12, 1, 10, 30, 0, DateTimeKind.Utc), pop.Date.ToUniversalTime())
        Assert.Equal("<42@example.org>", pop.MessageId)
        Assert.Equal("GalveVik Testers", pop.Organization)
        Assert.Equal("Handwritten 1.0", pop.Mailer)
        Assert.Equal("1", pop.Priority)
        Assert.Equal("en-GB", pop.Language)
        Assert.Equal("1.0", pop.MimeVersion)
        Assert.Equal("7bit", pop.Encoding)
        Assert.False(pop.IsMultipart)
        ' The dot-stuffed line comes back with its single leading dot.
        Assert.Equal("First line" + vbCrLf + ".dotted line" + vbCrLf + "Last line", pop.Body)
        Assert.True(pop.Size > 0)

        ' With MaxLines set, the message is fetched again with TOP: Body shrinks to one line while
        ' every header stays complete.
        pop.MaxLines = 1
        Assert.True(pop.GetEmail(1))
        Assert.Equal("First line", pop.Body)
        Assert.Equal("carol@example.org", pop.Cc)
        pop.CloseConnection()
    End Sub

    <Theory>
    <InlineData(True, 1)>
    <InlineData(False, 3)>
    Public Sub DeletionsAreCommittedByCloseConnectionOnlyWhenUpdateServerIsSet(ByVal update As Boolean, ByVal remaining As Integer)
        ' Message 1 is deleted by number and message 2 as the current one. NextEmail must still
        ' move on to 3. Closing with update True commits both deletions and leaves 1 message,
        ' while update False leaves all 3.
        For i As Integer = 1 To 3
            DropMessage(i.ToString() + ".raw.galvevik", "Subject: message " + i.ToString() + vbLf + vbLf + "text" + vbLf)
        Next
        Dim pop As Pop3Client = OpenInbox(update:=update)
        Assert.True(pop.DeleteEmail(1))
        Assert.True(pop.GetEmail(2))
        Assert.True(pop.DeleteCurrentEmail())
        Assert.True(pop.NextEmail())
        Assert.Equal(3, pop.Position)
        pop.CloseConnection()

        ' The second session always uses the default update setting; only the count it finds is
        ' checked.
        pop = OpenInbox()
        Assert.Equal(remaining, pop.MessageCount)
        pop.CloseConnection()
    End Sub

    <Fact>
    Public Sub Pop3ClientRaisesItsExceptionsAndFindsNoMailPastTheLast()
        ' A wrong password gives Pop3LoginException. Port 11111, where no server listens, gives
        ' Pop3ConnectException.
        Assert.Throws(Of PopObjects.Pop3LoginException)(Function() OpenInbox("wrong"))
        Assert.Throws(Of PopObjects.Pop3ConnectException)(Function() OpenInbox(port:=11111))
        Dim pop As Pop3Client = OpenInbox()
        ' In the empty mailbox, GetEmail(1) returns False instead of throwing.
        Assert.False(pop.GetEmail(1))
        pop.CloseConnection()
    End Sub

    <Fact>
    Public Sub SmtpClientReportsFailuresInStatusAndClearsTheRecipients()
        ' Port 11111 has no server, so Send below must fail.
        Dim smtp As SmtpClient = NewSmtpClient(11111)
        Assert.Equal(-1, smtp.AddAttachment("/no/such/file.txt"))
        Assert.NotEmpty(smtp.StatusMessage)
        ' The test assembly itself serves as an existing file, so this attachment is accepted even
        ' though Send will fail.
        Assert.Equal(0, smtp.AddAttachment(GetType(MailTests).Assembly.Location))
        Assert.Equal(-1, smtp.Send())
        Assert.NotEqual("Success", smtp.StatusMessage)
        ' After the failed Send, ToAddress reads as empty, so both recipients were cleared.
        Assert.Equal("", smtp.ToAddress)
    End Sub

End Class
