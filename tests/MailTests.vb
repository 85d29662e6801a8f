' Tests clsMail sending over SMTP and Pop3Mail reading over POP3, mostly against the servers from
' MailServersFixture, which share one mailbox across the class. Each sending test reads the box
' back with FetchAndDeleteAll, which empties it so the next test sees only its own mail. The last
' tests point Pop3Mail at small TcpListener servers on OS-chosen ports that send scripted replies,
' reaching error paths the real server does not produce.
Imports System.IO
Imports System.Net
Imports System.Net.Mail
Imports System.Net.Sockets
Imports Xunit

Public Class MailTests
    Implements IClassFixture(Of MailServersFixture)

    Private ReadOnly _servers As MailServersFixture

    Public Sub New(servers As MailServersFixture)
        _servers = servers
    End Sub

    ''' <summary>
    ''' Reads every mail in alice's box through Pop3Mail, deletes it, and checks that the box is empty after.
    ''' </summary>
    Private Function FetchAndDeleteAll() As List(Of String)
        Dim mails As New List(Of String)
        Using pop As New Pop3Mail
            pop.Connect("127.0.0.1", "alice", "secret", _servers.Pop3Port)
            For Each msg As Pop3Mail.Pop3Message In pop.List()
                Dim reply As Pop3Mail.Pop3Message = pop.Retrieve(msg)
                ' The size from the listing must equal the retrieved text's length.
                Assert.Equal(msg.bytes, CLng(reply.message.Length))
                mails.Add(reply.message)
                pop.Delete(msg)
            Next
            pop.Disconnect()
        End Using
        ' POP3 applies deletions only when a session ends, so a second session is needed to see
        ' the empty box.
        Using pop As New Pop3Mail
            pop.Connect("127.0.0.1", "alice", "secret", _servers.Pop3Port)
            Assert.Empty(pop.List())
            pop.Disconnect()
        End Using
        Return mails
    End Function

    <Fact>
    Public Sub SentMailArrivesAndIsReadBackOverPop3()
        Dim attachment As New Attachment(New MemoryStream(Text.Encoding.ASCII.GetBytes("attached text")), "notes.txt")
        Using mail As New clsMail("127.0.0.1", _servers.SmtpPort) With {.ReplyTo = "reply@example.com"}
            Assert.True(mail.SendMail("Monthly report", "Body of the report", "from@example.com", "to@example.com",
                                      "cc@example.com", "bcc@example.com", False, New List(Of Attachment) From {attachment}))
        End Using
        ' Disposing clsMail after sending has closed the attachment's stream.
        Assert.False(attachment.ContentStream.CanRead)

        Dim sMail As String = Assert.Single(FetchAndDeleteAll())
        Assert.Contains("Subject: Monthly report", sMail)
        Assert.Contains("Cc: cc@example.com", sMail)
        Assert.Contains("Reply-To: reply@example.com", sMail)
        ' Bcc never becomes a header; the receiving server records envelope recipients in
        ' X-RcptTo, which is where the bcc address shows.
        Assert.Matches("X-RcptTo: .*bcc@example.com", sMail)
        Assert.Contains("Body of the report", sMail)
        Assert.Contains("notes.txt", sMail)
    End Sub

    <Fact>
    Public Sub OverrideReceiverGetsTheMailAlone()
        ' With OverrideReceiver set, only that address receives the mail, and the From property
        ' wins over the sender argument.
        Using mail As New clsMail("127.0.0.1", _servers.SmtpPort) With {.OverrideReceiver = "tester@example.com", .From = "prop@example.com"}
            Assert.True(mail.SendMail("Test", "Original body", "arg@example.com", "to@example.com", "cc@example.com", "bcc@example.com"))
        End Using
        Dim sMail As String = Assert.Single(FetchAndDeleteAll())
        Assert.Contains("X-RcptTo: tester@example.com" & vbCrLf, sMail)
        Assert.Contains("X-MailFrom: prop@example.com" & vbCrLf, sMail)
        ' The original addressees move into an HTML block placed before the original body, and no
        ' Cc header remains.
        Assert.Contains("text/html", sMail)
        Assert.Contains("Receiver: [to@example.com]<BR>", sMail)
        Assert.DoesNotContain("Cc:", sMail)
        Dim iBlock As Integer = sMail.IndexOf("Original Email Sender/Receiver")
        ' This range checks that the block exists and comes before the receiver line. The next
        ' check puts the BCC line between the block's start and the body.
        Assert.InRange(iBlock, 0, sMail.IndexOf("Receiver: [to@example.com]"))
        Assert.InRange(sMail.IndexOf("BCC: [bcc@example.com]"), iBlock, sMail.IndexOf("Original body"))
    End Sub

    <Fact>
    Public Sub OnlyMissingSenderOrReceiverStopsTheMail()
        Using mail As New clsMail("127.0.0.1", _servers.SmtpPort)
            ' An empty sender and a blank receiver fail, with ErrorException saying why. Nothing
            ' for Cc and Bcc still sends.
            Assert.False(mail.SendMail("Test", "Body", "", "to@example.com"))
            Assert.Equal("From email cannot be empty.", mail.ErrorException.Message)
            Assert.False(mail.SendMail("Test", "Body", "from@example.com", " "))
            Assert.Equal("Receiver email cannot be empty.", mail.ErrorException.Message)
            Assert.True(mail.SendMail("No copies", "Body", "from@example.com", "to@example.com", Nothing, Nothing))
        End Using
        Assert.Contains("Subject: No copies", Assert.Single(FetchAndDeleteAll()))
    End Sub

    <Fact>
    Public Sub WrongPasswordRaisesPop3ExceptionWithTheServerLine()
        Using pop As New Pop3Mail
            Dim ex = Assert.Throws(Of Pop3Mail.Pop3Exception)(Sub() pop.Connect("127.0.0.1", "alice", "wrong", _servers.Pop3Port))
            Assert.StartsWith("-ERR", ex.Message)
        End Using
    End Sub

    <Fact>
    Public Sub GreetingOtherThanOkIsReported()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim server = listener.AcceptTcpClientAsync().ContinueWith(
            Sub(t)
                ' "-ERR busy" plus CRLF is 9 + 2 = 11 bytes, all written before the connection
                ' closes.
                t.Result.GetStream().Write(Text.Encoding.ASCII.GetBytes("-ERR busy" & vbCrLf), 0, 11)
                t.Result.Close()
            End Sub)
        Using pop As New Pop3Mail
            Dim ex = Assert.Throws(Of Pop3Mail.Pop3Exception)(
                Sub() pop.Connect("127.0.0.1", "alice", "secret", CType(listener.LocalEndpoint, IPEndPoint).Port))
            ' The exception message is the whole greeting line, line break included.
            Assert.Equal("-ERR busy" & vbCrLf, ex.Message)
        End Using
        listener.Stop()
    End Sub

    <Fact>
    Public Sub RetrieveReadsLongLinesAndReportsAClosedConnection()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim sLong As New String("x"c, 3000)
        listener.AcceptTcpClientAsync().ContinueWith(
            Sub(t)
                Using client = t.Result, reader As New StreamReader(client.GetStream()),
                      writer As New StreamWriter(client.GetStream()) With {.AutoFlush = True, .NewLine = vbCrLf}
                    writer.WriteLine("+OK ready")
                    ' After the greeting, each reply answers one command: two for Connect, then a
                    ' multi-line reply with a 3000-character line ended by the "." line, then one
                    ' that never ends before the connection closes.
                    For Each sReply As String In {"+OK", "+OK", "+OK" & vbCrLf & sLong & vbCrLf & ".", "+OK" & vbCrLf & "cut off"}
                        reader.ReadLine()
                        writer.WriteLine(sReply)
                    Next
                End Using
            End Sub)
        Using pop As New Pop3Mail
            pop.Connect("127.0.0.1", "alice", "secret", CType(listener.LocalEndpoint, IPEndPoint).Port)
            ' Retrieve returns the body lines with their CRLF, without the status line or the
            ' terminating dot.
            Assert.Equal(sLong & vbCrLf, pop.Retrieve(New Pop3Mail.Pop3Message With {.number = 1}).message)
            ' If Retrieve hung, Wait would return False after ten seconds instead of throwing, and
            ' Assert.Throws would fail. The closed connection must instead surface as a
            ' Pop3Exception wrapped in an AggregateException.
            Dim retrieval = Task.Run(Function() pop.Retrieve(New Pop3Mail.Pop3Message With {.number = 2}))
            Dim ex = Assert.Throws(Of AggregateException)(Sub() retrieval.Wait(10000))
            Assert.IsType(Of Pop3Mail.Pop3Exception)(ex.InnerException)
        End Using
        listener.Stop()
    End Sub

End Class
