Imports System.IO
Imports System.Net.Mail
Imports System.Text.RegularExpressions
Imports GalvaRa
Imports Xunit

''' <summary>
''' Sends through the SMTP server that test.sh starts on 127.0.0.1; each mail it takes lands as a
''' file in $GALVARA_SMTP_DIR/new, headed by X-MailFrom and X-RcptTo.
''' </summary>
Public Class EmailTests

    ''' <summary>
    ''' The port and mail folder come from the environment that test.sh sets. The tag is unique per
    ''' test instance, so mails from other tests are filtered out.
    ''' </summary>
    Private ReadOnly miPort As UInt16 = UInt16.Parse(Environment.GetEnvironmentVariable("GALVARA_SMTP_PORT"))
    Private ReadOnly msMailDir As String = Path.Combine(Environment.GetEnvironmentVariable("GALVARA_SMTP_DIR"), "new")
    Private ReadOnly msTag As String = Guid.NewGuid().ToString("N")

    ''' <summary>
    ''' The mails whose subject holds this test's tag, in the order the server took them
    ''' </summary>
    Private Function Received(ByVal iCount As Integer) As List(Of String)
        Dim lstMails As New List(Of String)
        ' Polls up to 100 times, 100 ms apart, since the server writes each mail a little after it
        ' is sent.
        For i = 1 To 100
            ' Files are ordered by the number after Q in their name, which keeps the order in
            ' which the server took them.
            lstMails = Directory.GetFiles(msMailDir).
                OrderBy(Function(s) CLng(Regex.Match(Path.GetFileName(s), "Q(\d+)").Groups(1).Value)).
                Select(Function(s) File.ReadAllText(s)).Where(Function(s) s.Contains(msTag)).ToList()
            If lstMails.Count >= iCount Then Exit For
            Threading.Thread.Sleep(100)
        Next
        ' The exact count must match, so a mail sent twice fails the test just as a missing one
        ' does.
        Assert.Equal(iCount, lstMails.Count)
        Return lstMails
    End Function

    <Fact>
    Public Sub SendDeliversOneFullMessage()
        Dim oEmail As New Email("127.0.0.1", miPort) With {
            .SenderAddress = "robot@company.example", .SenderName = "Robot",
            .Recipients = "a@x.example; b@x.example;", .CCRecipients = "b@x.example,c@x.example",
            .BCCRecipients = "d@x.example", .Subject = "Full " & msTag,
            .Body = "Hello <b>there</b>", .Priority = MailPriority.High}
        oEmail.AddAttachment(New Attachment(New MemoryStream(Text.Encoding.ASCII.GetBytes("file data")), "notes.txt"))
        oEmail.AddResource(New LinkedResource(New MemoryStream(New Byte() {1, 2, 3}), "image/png") With {.ContentId = "logo"})
        oEmail.Send()

        oEmail = New Email("127.0.0.1", miPort) With {.Recipients = "e@x.example", .Subject = "Plain " & msTag, .Body = "<p>Hi</p>", .HTMLBody = False}
        oEmail.Send()

        Dim lstMails = Received(2)
        Dim sMail = lstMails(0)
        Assert.Contains("From: ""Robot"" <robot@company.example>", sMail)
        Assert.Contains("X-MailFrom: robot@company.example", sMail)
        Assert.Contains("To: a@x.example, b@x.example" & vbLf, sMail)
        ' The address already in To is left out of Cc, while the BCC address shows only among the
        ' envelope recipients.
        Assert.Contains("Cc: c@x.example" & vbLf, sMail)
        Assert.Contains("X-RcptTo: a@x.example, b@x.example, c@x.example, d@x.example" & vbLf, sMail)
        ' High priority appears as X-Priority 1.
        Assert.Contains("X-Priority: 1", sMail)
        Assert.Contains("content-type: text/html", sMail)
        ' The linked resource makes the message multipart/related; the attachment and resource
        ' bodies follow their headers in base64.
        Assert.Contains("multipart/related", sMail)
        Assert.Contains("content-ID: <logo>" & vbLf & vbLf & "AQID", sMail)
        Assert.Contains("filename=notes.txt" & vbLf & vbLf & "ZmlsZSBkYXRh", sMail)

        Assert.Contains("Content-Type: text/plain", lstMails(1))
        Assert.Contains("<p>Hi</p>", lstMails(1))
        ' With no sender set, the default noreply address is used, and HTMLBody False sends the
        ' markup as plain text.
        Assert.Contains("From: noreply@company.example", lstMails(1))

        ' Without an explicit setting, HTMLBody follows the body: a lone less-than sign is not
        ' HTML, but the start of a tag is.
        Assert.False(New Email With {.Body = "a < b"}.HTMLBody)
        Assert.True(New Email With {.Body = "a<br"}.HTMLBody)
    End Sub

    <Fact>
    Public Sub SendWithoutRecipientsThrowsAtOnce()
        Dim oEmail As New Email("127.0.0.1", miPort) With {.CCRecipients = "c@x.example"}
        Dim oWatch = Stopwatch.StartNew()
        ' Having only CC recipients counts as having none. The five-second bound shows the throw
        ' comes before any connection or retry.
        Dim ex = Assert.Throws(Of Exception)(Sub() oEmail.Send())
        Assert.Equal("No recipients specified for email!", ex.Message)
        Assert.InRange(oWatch.Elapsed.TotalSeconds, 0, 5)
    End Sub

    <Fact>
    Public Sub StaticSendsGoThroughTheQueueInOrder()
        ' These static fields are shared by all static sends, so the test sets them before
        ' sending.
        Email.msStaticEmailServer = "127.0.0.1"
        Email.miStaticEmailServerPort = miPort
        Email.msStaticSenderAddress = "static@company.example"
        Email.msStaticDefaultRecipient = "fallback@company.example"

        ' An empty recipient falls back to the default one, and line breaks in an HTML body become
        ' br tags.
        Email.StaticSendEmail("Static", "", "One " & msTag, "Line <i>1</i>" & vbCrLf & "Line 2")
        ' The last argument replaces the static sender, and a plain body keeps its line breaks.
        Email.StaticSendEmailWithAttachment("Static", "a@x.example", "Two " & msTag, "plain" & vbCrLf & "text",
                                            New Attachment(New MemoryStream(New Byte() {65}), "one.txt"), "other@company.example")
        ' While a batch runs, new mails only join the queue; the next send out takes them in order.
        Email.mbStaticRunningBatch = True
        Email.StaticSendEmail("Static", "b@x.example", "Three " & msTag, "x")
        Email.mbStaticRunningBatch = False
        Email.StaticSendEmailWithAttachments("Static", "c@x.example,d@x.example", "Four " & msTag, "y",
                                             New List(Of Attachment) From {New Attachment(New MemoryStream(New Byte() {66}), "b.txt"),
                                                                           New Attachment(New MemoryStream(New Byte() {67}), "c.txt")})

        Dim lstMails = Received(4)
        Assert.Contains("Subject: One", lstMails(0))
        Assert.Contains("X-MailFrom: static@company.example", lstMails(0))
        Assert.Contains("X-RcptTo: fallback@company.example" & vbLf, lstMails(0))
        Assert.Contains("Line <i>1</i><br/>Line 2", lstMails(0))
        Assert.Contains("X-MailFrom: other@company.example", lstMails(1))
        Assert.Contains("plain" & vbLf & "text", lstMails(1))
        Assert.Contains("filename=one.txt", lstMails(1))
        Assert.Contains("Subject: Three", lstMails(2))
        Assert.Contains("X-RcptTo: c@x.example, d@x.example" & vbLf, lstMails(3))
        Assert.Contains("filename=b.txt", lstMails(3))
        Assert.Contains("filename=c.txt", lstMails(3))
        ' Once every queued mail has gone out, the shared batch list is left empty.
        Assert.Empty(Email.mlstStaticEmailBatch)
    End Sub

    <Fact>
    Public Sub StaticSendsFromTwoThreadsAtOnceAllGoOutOnce()
        Email.msStaticEmailServer = "127.0.0.1"
        Email.miStaticEmailServerPort = miPort
        For i = 1 To 40
            ' The barrier starts both sends at once, so both threads reach the shared queue
            ' together. 40 rounds give 80 mails, and each must arrive once.
            Dim oBarrier As New Threading.Barrier(2)
            Task.WaitAll({"A", "B"}.Select(Function(s) Task.Factory.StartNew(Sub()
                                                                                oBarrier.SignalAndWait()
                                                                                Email.StaticSendEmail("Static", "a@x.example", s & " " & msTag, "x")
                                                                            End Sub, TaskCreationOptions.LongRunning)).ToArray())
        Next
        Received(80)
    End Sub

    <Fact>
    Public Sub AQueueThatGivesUpTwiceIsTriedAgain()
        ' Nothing answers on the port at first: the batch gives up after a minute, and so does its
        ' restart 15 seconds later. The port then leads to the SMTP server for the next restart.
        Dim oListener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        ' Port 0 lets the system choose a free port, and stopping the listener leaves nothing
        ' answering on it.
        oListener.Start()
        Dim iPort = CType(oListener.LocalEndpoint, Net.IPEndPoint).Port
        oListener.Stop()
        Email.msStaticEmailServer = "127.0.0.1"
        Email.miStaticEmailServerPort = iPort
        ' Zero retries makes the first send give up and throw; the Finally block puts back 30 for
        ' the other tests.
        Email.mbteStaticRetryCount = 0
        Try
            Assert.ThrowsAny(Of Exception)(Sub() Email.StaticSendEmail("Static", "a@x.example", "Retried " & msTag, "x"))
            Threading.Thread.Sleep(80 * 1000)
            oListener = New Net.Sockets.TcpListener(Net.IPAddress.Loopback, iPort)
            oListener.Start()
            Dim oAccept = oListener.AcceptTcpClientAsync()
            Assert.True(oAccept.Wait(30 * 1000), "The queue was not tried again.")
            ' The retried connection is relayed both ways to the real SMTP server until the server
            ' side closes.
            Using oIn = oAccept.Result, oOut As New Net.Sockets.TcpClient("127.0.0.1", miPort)
                oIn.GetStream().CopyToAsync(oOut.GetStream())
                oOut.GetStream().CopyTo(oIn.GetStream())
            End Using
            Received(1)
            Assert.Empty(Email.mlstStaticEmailBatch)
        Finally
            oListener.Stop()
            Email.mbteStaticRetryCount = 30
        End Try
    End Sub

End Class
