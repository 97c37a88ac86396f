' Stand-in for the commercial MailBee SMTP library, which no registry serves: only the members
' MailSendOne uses, handing the SMTP work on to MailKit and the MX lookups on to DnsClient.
' It has no licensing of its own; LicenseKey, TcpBufSize, Log and MaxThreadCount are plain values.

Public Class [Global]
    Public Shared LicenseKey As String = ""
    Public Shared TcpBufSize As Integer
End Class

Public Enum AuthenticationMethods
    None = 0
End Enum

Public Enum LogFormatOptions
    None = 0
End Enum

Public Class MailBeeException
    Inherits Exception
    Public Sub New(ByVal message As String, Optional ByVal inner As Exception = Nothing)
        MyBase.New(message, inner)
    End Sub
End Class

Public Class MailBeeConnectionException
    Inherits MailBeeException
    Public Sub New(ByVal message As String, Optional ByVal inner As Exception = Nothing)
        MyBase.New(message, inner)
    End Sub
End Class

Namespace SmtpMail

    ''' <summary>A list of addresses; AsString takes them separated by ";" or ",".</summary>
    Public Class EmailAddressList
        Public Items As New InternetAddressList()
        Public Property AsString As String
            Get
                Return Items.ToString()
            End Get
            Set(ByVal value As String)
                Items.Clear()
                For Each sPart As String In value.Split(";"c, ","c)
                    If sPart.Trim <> "" Then Items.Add(MailboxAddress.Parse(sPart.Trim))
                Next
            End Set
        End Property
    End Class

    Public Class RecipientList
        Inherits List(Of String)
        Public Overrides Function ToString() As String
            Return String.Join(vbCrLf, Me)
        End Function
    End Class

    Public Class SmtpServer
        Public Name, User, Password As String
        Public Method As AuthenticationMethods
    End Class

    Public Class SmtpServerList
        Inherits List(Of SmtpServer)
        Public Overloads Sub Add(ByVal name As String, ByVal user As String, ByVal password As String, ByVal method As AuthenticationMethods)
            Add(New SmtpServer With {.Name = name, .User = user, .Password = password, .Method = method})
        End Sub
    End Class

    Public Class DnsServerList
        Inherits List(Of DnsClient.NameServer)
        ''' <summary>Reads DNS_SERVERS ("host:port" list) when set, else the system's resolvers.</summary>
        Public Sub Autodetect()
            Dim sServers As String = Environment.GetEnvironmentVariable("DNS_SERVERS")
            If sServers <> "" Then
                For Each sServer As String In sServers.Split(";"c, ","c, " "c)
                    If sServer <> "" Then Add(IPEndPoint.Parse(sServer))
                Next
            Else
                AddRange(DnsClient.NameServer.ResolveNameServers())
            End If
        End Sub
    End Class

    Public Class LogSettings
        Public Enabled As Boolean
        Public Filename As String
        Public Format As LogFormatOptions
    End Class

    Public Class MailMessage
        Public BodyPlainText As String = ""
        Public BodyHtmlText As String = ""
        Public Attachments As New List(Of String)
        Public Size As Long
    End Class

    Public Class SmtpMessageMXLookupDoneEventArgs
        Public SuccessfulDomains As List(Of String)
        Public MailMessage As MailMessage
    End Class

    Public Class SmtpMessageDataChunkSentEventArgs
        Public BytesJustSent, TotalBytesSent, DataTotalLength As Long
    End Class

    Public Class Smtp
        Implements MailKit.ITransferProgress

        Public DnsServers As New DnsServerList
        Public SmtpServers As New SmtpServerList
        Public From As New EmailAddressList
        Public [To] As New EmailAddressList
        Public Cc As New EmailAddressList
        Public Bcc As New EmailAddressList
        Public Subject As String = ""
        Public Message As New MailMessage
        Public Log As New LogSettings
        Public MaxThreadCount As Integer

        Public Event MessageMXLookupDone(ByVal sender As Object, ByVal e As SmtpMessageMXLookupDoneEventArgs)
        Public Event MessageDataChunkSent(ByVal sender As Object, ByVal e As SmtpMessageDataChunkSentEventArgs)

        Private client As New RefusalClient
        Private bytesReported As Long

        ''' <summary>Keeps each refused recipient instead of failing the whole send.</summary>
        Private Class RefusalClient
            Inherits MailKit.Net.Smtp.SmtpClient
            Public Refused As New RecipientList
            Protected Overrides Sub OnRecipientNotAccepted(ByVal message As MimeMessage, ByVal mailbox As MailboxAddress, ByVal response As MailKit.Net.Smtp.SmtpResponse)
                Refused.Add(mailbox.Address)
            End Sub
            Protected Overrides Sub OnNoRecipientsAccepted(ByVal message As MimeMessage)
            End Sub
        End Class

        Public ReadOnly Property IsConnected As Boolean
            Get
                Return client.IsConnected
            End Get
        End Property

        Public Function GetRefusedRecipients() As RecipientList
            Return client.Refused
        End Function

        Public Sub Disconnect()
            client.Disconnect(True)
        End Sub

        ''' <summary>
        ''' MailBee's own Smtp.Send returns a Boolean, but this stub's Send returns nothing, so a
        ''' failure reaches the caller only as an exception, wrapped in MailBeeException unless it
        ''' already is one.
        ''' </summary>
        Public Sub Send()
            client.Refused.Clear()
            Try
                Dim mime As New MimeMessage()
                mime.From.AddRange(From.Items)
                mime.To.AddRange([To].Items)
                mime.Cc.AddRange(Cc.Items)
                mime.Bcc.AddRange(Bcc.Items)
                mime.Subject = Subject
                Dim body As New BodyBuilder With {.TextBody = If(Message.BodyPlainText = "", Nothing, Message.BodyPlainText),
                                                  .HtmlBody = If(Message.BodyHtmlText = "", Nothing, Message.BodyHtmlText)}
                For Each sAtt As String In Message.Attachments
                    body.Attachments.Add(sAtt)
                Next
                mime.Body = body.ToMessageBody()
                Using ms As New System.IO.MemoryStream
                    mime.WriteTo(ms)
                    Message.Size = ms.Length
                End Using
                Dim recipients As List(Of MailboxAddress) = mime.To.Mailboxes.Concat(mime.Cc.Mailboxes).Concat(mime.Bcc.Mailboxes).ToList()

                If SmtpServers.Count > 0 Then
                    Dim server As SmtpServer = SmtpServers(0)
                    Dim iColon As Integer = server.Name.LastIndexOf(":")
                    Dim sHost As String = If(iColon > -1, server.Name.Substring(0, iColon), server.Name)
                    Dim iPort As Integer = If(iColon > -1, CInt(server.Name.Substring(iColon + 1)), 25)
                    Deliver(mime, sHost, iPort, recipients, server)
                Else
                    ' Direct delivery: one message per domain, to the domain's lowest-preference MX.
                    Dim dns As New DnsClient.LookupClient(New DnsClient.LookupClientOptions(DnsServers.ToArray()) With {.UseCache = False})
                    Dim hosts As New Dictionary(Of IGrouping(Of String, MailboxAddress), String)
                    For Each domain As IGrouping(Of String, MailboxAddress) In recipients.GroupBy(Function(m) m.Domain.ToLowerInvariant())
                        Dim mx As DnsClient.Protocol.MxRecord = dns.Query(domain.Key, DnsClient.QueryType.MX).Answers.MxRecords().OrderBy(Function(r) r.Preference).FirstOrDefault()
                        If mx Is Nothing Then
                            client.Refused.AddRange(domain.Select(Function(m) m.Address))
                        Else
                            hosts(domain) = dns.Query(mx.Exchange.Value, DnsClient.QueryType.A).Answers.ARecords().First().Address.ToString()
                        End If
                    Next
                    RaiseEvent MessageMXLookupDone(Me, New SmtpMessageMXLookupDoneEventArgs With {.SuccessfulDomains = hosts.Keys.Select(Function(d) d.Key).ToList(), .MailMessage = Message})
                    For Each found As KeyValuePair(Of IGrouping(Of String, MailboxAddress), String) In hosts
                        Deliver(mime, found.Value, 25, found.Key.ToList(), Nothing)
                    Next
                End If
            Catch ex As Exception When Not TypeOf ex Is MailBeeException
                Throw New MailBeeException(ex.Message, ex)
            End Try
        End Sub

        Private Sub Deliver(ByVal mime As MimeMessage, ByVal sHost As String, ByVal iPort As Integer, ByVal recipients As List(Of MailboxAddress), ByVal server As SmtpServer)
            Try
                client.Connect(sHost, iPort, MailKit.Security.SecureSocketOptions.Auto)
            Catch ex As Exception
                Throw New MailBeeConnectionException(ex.Message, ex)
            End Try
            If server IsNot Nothing AndAlso server.Method <> AuthenticationMethods.None AndAlso client.Capabilities.HasFlag(MailKit.Net.Smtp.SmtpCapabilities.Authentication) Then
                client.Authenticate(server.User, server.Password)
            End If
            bytesReported = 0
            client.Send(FormatOptions.Default, mime, mime.From.Mailboxes.First(), recipients, Nothing, Me)
            client.Disconnect(True)
        End Sub

        Private Sub Report(ByVal bytesTransferred As Long, ByVal totalSize As Long) Implements MailKit.ITransferProgress.Report
            RaiseEvent MessageDataChunkSent(Me, New SmtpMessageDataChunkSentEventArgs With {.BytesJustSent = bytesTransferred - bytesReported, .TotalBytesSent = bytesTransferred, .DataTotalLength = totalSize})
            bytesReported = bytesTransferred
        End Sub

        Private Sub Report(ByVal bytesTransferred As Long) Implements MailKit.ITransferProgress.Report
            Report(bytesTransferred, Math.Max(Message.Size, bytesTransferred))
        End Sub
    End Class

End Namespace
