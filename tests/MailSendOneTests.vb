' Runs MailSendOne.sendMail against a fresh SQLite file and an in-process SMTP server on
' 127.0.0.1:25 that refuses every recipient at refused.test.
Public Class MailSendOneTests
    ''' <summary>
    ''' Shared because the SMTP server is started once per process in the shared constructor, while
    ''' xUnit builds a new instance for each test; each instance clears it in New, and SaveAsync
    ''' locks it because sessions save on server threads.
    ''' </summary>
    Private Shared ReadOnly Received As New List(Of MimeKit.MimeMessage)
    ''' <summary>
    ''' Envelope recipients of each received message, joined with ",": these can differ from the To
    ''' header, which shows whether Cc copies went out as separate SMTP transactions.
    ''' </summary>
    Private Shared ReadOnly Envelopes As New List(Of String)
    Private ReadOnly sysParams As String()

    Private Class Store
        Inherits SmtpServer.Storage.MessageStore
        ''' <summary>
        ''' Parses the raw DATA bytes back into a MimeMessage and records the RCPT addresses of the
        ''' same transaction under one lock, so both lists stay index-aligned.
        ''' </summary>
        Public Overrides Function SaveAsync(context As SmtpServer.ISessionContext, transaction As SmtpServer.IMessageTransaction, buffer As ReadOnlySequence(Of Byte), token As Threading.CancellationToken) As Task(Of SmtpServer.Protocol.SmtpResponse)
            SyncLock Received
                Received.Add(MimeKit.MimeMessage.Load(New IO.MemoryStream(buffer.ToArray())))
                Envelopes.Add(String.Join(",", transaction.To.Select(Function(t) t.User & "@" & t.Host)))
            End SyncLock
            ' Answering Ok makes the client treat every accepted recipient as delivered.
            Return Task.FromResult(SmtpServer.Protocol.SmtpResponse.Ok)
        End Function
    End Class

    Shared Sub New()
        Dim services As New SmtpServer.ComponentModel.ServiceProvider()
        services.Add(New Store())
        ' Any recipient at refused.test is rejected at RCPT; the MailBee stub's client collects
        ' such addresses in its refused list instead of failing the send.
        services.Add(New SmtpServer.Storage.DelegatingMailboxFilter(Function(rcpt As SmtpServer.Mail.IMailbox, from As SmtpServer.Mail.IMailbox) rcpt.Host <> "refused.test"))
        Dim options = New SmtpServer.SmtpServerOptionsBuilder().ServerName("localhost").Endpoint(Sub(b) b.Endpoint(New IPEndPoint(IPAddress.Loopback, 25))).Build()
        Dim unused = New Global.SmtpServer.SmtpServer(options, services).StartAsync(Threading.CancellationToken.None)
        Threading.Thread.Sleep(500)
    End Sub

    ''' <summary>
    ''' Each test gets a fresh temp directory as the current directory, because the stubs write
    ''' filestore/ and sms-outbox.txt relative to it and the attachments a.txt and b.txt are passed
    ''' as relative names.
    ''' </summary>
    Public Sub New()
        Received.Clear()
        Envelopes.Clear()
        Dim sDir As String = IO.Directory.CreateTempSubdirectory("mailengine").FullName
        IO.Directory.SetCurrentDirectory(sDir)
        ' The second element becomes the logged MS_USER value, "alice" in the assertions below.
        sysParams = {"Data Source=" & IO.Path.Combine(sDir, "mail.db"), "alice"}
        Rows(IO.File.ReadAllText(IO.Path.Combine(AppContext.BaseDirectory, "schema.sql")))
        IO.File.WriteAllText("a.txt", "first file")
        IO.File.WriteAllText("b.txt", "second file")
    End Sub

    ''' <summary>
    ''' Also used for plain inserts, where the returned rows are simply ignored.
    ''' </summary>
    Private Function Rows(sSql As String) As DataRowCollection
        Return DBBase.AppDB.getDataSet(sysParams, sSql, Nothing).Tables(0).Rows
    End Function

    Private Function Send(sTo As String, sNames As String, Optional sAtts As String = "", Optional sDocID As String = "", Optional booSms As Boolean = False,
                          Optional booMerge As Boolean = False, Optional booBCC As Boolean = False, Optional configure As Action(Of MailSendOne) = Nothing) As String
        Dim mail As New MailSendOne With {.mSmtpServer = "127.0.0.1", .mSmtpFrom = "sender@sender.test"}
        If configure IsNot Nothing Then configure(mail)
        Return mail.sendMail(sysParams, "", sTo, sNames, "cc@z.test", "", "Hi", "Hello text", "<p>Hello</p>", sAtts, sDocID, booSms, booMerge, booBCC)
    End Function

    <Fact>
    Public Sub RelaySendsEachAddressAndLogsIt()
        ' The empty entry between ";;" is skipped: two addresses with names "A,B" give two
        ' separate messages, each To header holding one address.
        Assert.Equal("ok", Send("a@x.test;;b@y.test", "A,B"))
        Assert.Equal({"a@x.test", "b@y.test"}, Received.Select(Function(m) m.To.ToString()).OrderBy(Function(s) s))
        Assert.All(Received, Sub(m)
                                 Assert.Equal("Hi", m.Subject)
                                 Assert.Equal("<p>Hello</p>", m.HtmlBody)
                                 Assert.Equal("cc@z.test", m.Cc.ToString())
                             End Sub)
        ' MS_ATT is 1 here with no attachments, and MS_FLAG 1 marks a delivered address (refused
        ' ones get -1, see ErrorsComeBackAsText).
        Dim logged = Rows("select MS_TO, MS_TO_NAME, MS_USER, MS_ATT, MS_FLAG from TNB_MAIL_S order by MS_TO")
        Assert.Equal({"a@x.test|A|alice|1|1", "b@y.test|B|alice|1|1"}, logged.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray)))
    End Sub

    <Fact>
    Public Sub PlainTextCarriesEveryAttachment()
        Dim mail As MailSendOne = Nothing
        ' Two files with a trailing ";" are sent as two attachments, yet MS_ATT is logged as 3,
        ' asserted below.
        Assert.Equal("ok", Send("a@x.test", "A", "a.txt;b.txt;", configure:=Sub(m)
                                                                           m.mSmtpHtml = False
                                                                           mail = m
                                                                       End Sub))
        Dim message = Received.Single()
        Assert.Equal("Hello text", message.TextBody.Trim())
        Assert.Null(message.HtmlBody)
        Assert.Equal({"a.txt", "b.txt"}, message.Attachments.Select(Function(a) a.ContentDisposition.FileName))
        Assert.Equal(3L, Rows("select MS_ATT from TNB_MAIL_S")(0)(0))
        ' The same instance is reused with no attachments, so the empty attachment list in the
        ' second message shows files from the earlier call do not carry over.
        Assert.Equal("ok", mail.sendMail(sysParams, "", "b@y.test", "B", "", "", "Hi", "Again", "", "", "", False, False, False))
        Assert.Empty(Received(1).Attachments)
    End Sub

    <Fact>
    Public Sub BlindCopySendsOnceAndLogsEachAddress()
        ' BCC mode sends one message for both addresses yet still writes one log row per address.
        Assert.Equal("ok", Send("a@x.test;b@y.test", "A,B", booBCC:=True))
        Assert.Single(Received)
        Assert.Equal(2L, Rows("select count(*) from TNB_MAIL_S")(0)(0))
    End Sub

    <Fact>
    Public Sub SignTypeIsOneOrTwoWhenMerged()
        ' The doubled quote stores the id c'1, so the sends below check that an apostrophe in the
        ' document id survives MailSendOne's SQL; CT_SIGN_TYPE becomes 1 without merge and 2 with
        ' it.
        Rows("insert into TNB_CONTRACT (CT_ID) values ('c''1')")
        Send("a@x.test", "A", sDocID:="c'1")
        Assert.Equal(1L, Rows("select CT_SIGN_TYPE from TNB_CONTRACT")(0)(0))
        Send("a@x.test", "A", sDocID:="c'1", booMerge:=True)
        Assert.Equal(2L, Rows("select CT_SIGN_TYPE from TNB_CONTRACT")(0)(0))
    End Sub

    <Fact>
    Public Sub SmsCodeIsStoredWithTheLastAttachment()
        Rows("insert into TNB_USER values ('a@x.test', '13800000000'), ('b@y.test', '')")
        ' Two recipients and two attachments still yield a single safe-code row, holding the last
        ' attachment (b.txt), its SHA-1 hex, sign name "A" and flag 1, while both mails go out.
        Assert.Equal("ok", Send("a@x.test;b@y.test", "A,B", "a.txt;b.txt;", "doc1", booSms:=True))
        Dim code = Rows("select SC_CODE, SC_FILE, SC_HASH_01, SC_SIGN_NAME, SC_FLAG from TNB_SAFE_CODE").Cast(Of DataRow).Single()
        Assert.Matches("^\d{6}$", code("SC_CODE"))
        Assert.Contains(code("SC_CODE"), IO.File.ReadAllText("sms-outbox.txt"))
        ' SC_FILE is stored relative to the file root with backslashes; the FileServer stub places
        ' it under filestore/root with slashes.
        Dim sStored As String = IO.Path.Combine("filestore", "root", code("SC_FILE").Replace("\", "/"))
        Assert.Equal("second file", IO.File.ReadAllText(sStored))
        Assert.Equal(Convert.ToHexString(Security.Cryptography.SHA1.HashData(IO.File.ReadAllBytes("b.txt"))), CStr(code("SC_HASH_01")))
        Assert.Equal("A 1", CStr(code("SC_SIGN_NAME") & " " & code("SC_FLAG")))
        Assert.Equal(2, Received.Count)
    End Sub

    <Fact>
    Public Sub RefusedSmsStopsThatMail()
        ' The hyphen makes the AliSmsSend stub reject the number, since it accepts digits only.
        Rows("insert into TNB_USER values ('a@x.test', '138-bad')")
        Assert.StartsWith("短信发送失败", Send("a@x.test;b@y.test", "A,B", booSms:=True))
        Assert.Equal("b@y.test", Received.Single().To.ToString())
        Assert.Equal(1L, Rows("select (select count(*) from TNB_MAIL_S) + (select count(*) from TNB_SAFE_CODE)")(0)(0))
    End Sub

    <Fact>
    Public Sub ErrorsComeBackAsText()
        ' One refused address does not stop the others: the refused one is listed in the returned
        ' text and logged with -1, the rest with 1.
        Assert.Contains("could not have been delivered to the following recipients:" & vbCrLf & "nobody@refused.test", Send("a@x.test;nobody@refused.test;b@y.test", "A,B,C"))
        Dim logged = Rows("select MS_TO, MS_FLAG from TNB_MAIL_S order by MS_TO")
        Assert.Equal({"a@x.test|1", "b@y.test|1", "nobody@refused.test|-1"}, logged.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray)))
        ' Nothing listens on loopback port 1, so the connection failure comes back as text rather
        ' than an exception.
        Assert.Contains("Typical reason is blocked SMTP port", Send("a@x.test", "A", configure:=Sub(m) m.mSmtpServer = "127.0.0.1:1"))
        Assert.EndsWith("outside the bounds of the array.", Send("a@x.test", "A", configure:=Sub(m) m.mSmtpSecureAuth = 5))
        ' Two addresses but one name: the first send returns "ok" and the error for the second is
        ' appended directly after it, with no separator.
        Assert.Equal("okIndex was outside the bounds of the array.", Send("a@x.test;b@y.test", "A"))
    End Sub

    <Fact>
    Public Sub NoRelayDeliversToEachDomainsMailExchanger()
        Dim dns As New DnsServer(New UdpServerTransport(New IPEndPoint(IPAddress.Loopback, 5353)))
        AddHandler dns.QueryReceived, Function(sender, e)
                                          Dim query = CType(e.Query, DnsMessage)
                                          Dim question = query.Questions(0)
                                          Dim response = query.CreateResponseInstance()
                                          If question.RecordType = RecordType.Mx AndAlso Not question.Name.ToString().StartsWith("nomx.") Then
                                              response.AnswerRecords.Add(New MxRecord(question.Name, 60, 10, DomainName.Parse("mx." & question.Name.ToString())))
                                          ElseIf question.RecordType = RecordType.A Then
                                              response.AnswerRecords.Add(New ARecord(question.Name, 60, IPAddress.Loopback))
                                          End If
                                          e.Response = response
                                          Return Task.CompletedTask
                                      End Function
        dns.Start()
        ' The Autodetect stub reads this variable; it is process-wide and stays set after the
        ' test.
        Environment.SetEnvironmentVariable("DNS_SERVERS", "127.0.0.1:5353")
        Try
            Assert.Equal("ok", Send("a@x.test;b@y.test", "A,B", configure:=Sub(m) m.mSmtpServer = ""))
            Assert.Equal({"a@x.test", "b@y.test", "cc@z.test", "cc@z.test"}, Envelopes.OrderBy(Function(s) s))
            Assert.Contains("could not have been delivered to the following recipients:" & vbCrLf & "c@nomx.test", Send("c@nomx.test", "C", configure:=Sub(m) m.mSmtpServer = ""))
        Finally
            dns.Stop()
        End Try
    End Sub
End Class
