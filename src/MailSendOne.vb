' Sends one e-mail per address in a semicolon-separated recipient list through a single reused
' MailBee Smtp object, and writes a log row for each address it processes. sendMail creates the
' mailer through InitializeMailBee on first use and picks an SMTP relay or DNS MX delivery. It
' then sets the contract's sign type and loops over the addresses, optionally texting and storing
' a six-digit code before each send. The license key and log folder are fixed at first
' initialisation, while server settings are read on every call. The two event handlers share
' msgsToSend and the byte counters to work out a send percentage.
Imports System.Text
Imports MailBee
Imports DBBase


Public Class MailSendOne
    Public mSmtpServer As String = "mail.sender.example"
    Public mSmtpServerPort As Integer = 110
    ''' <summary>
    ''' Used as an index into authMethodArray, so only 0 to 4 are valid; index 0 means no
    ''' authentication.
    ''' </summary>
    Public mSmtpSecureAuth As Integer = 2
    Public mSmtpFrom As String = "sender@sender.example"
    Public mSmtpFromName As String = "sender@sender.example"
    Public mSmtpUser As String = "sender@sender.example"
    Public mSmtpPassword As String = "<password>"
    Public mSmtpHtml As Boolean = True
    Public mFolder As String = ""
    Public mLicenseKey As String = ""

    ''' <summary>
    ''' Created once and reused by every later call, so recipients, bodies and attachments are
    ''' overwritten on each iteration rather than built fresh.
    ''' </summary>
    Private mailer As MailBee.SmtpMail.Smtp = Nothing

    Private aborted As Boolean = False
    ''' <summary>
    ''' Set to 1 for relay delivery, or to the number of resolved domains after an MX lookup; it
    ''' selects the progress formula in OnMessageDataChunkSent.
    ''' </summary>
    Private msgsToSend As Integer
    Private totalBytesToSend As Integer
    Private totalBytesSent As Integer

    ''' <summary>
    ''' Indexed by mSmtpSecureAuth; the selected entry is passed to SmtpServers.Add as the
    ''' authentication method.
    ''' </summary>
    Private authMethodArray As MailBee.AuthenticationMethods() = New MailBee.AuthenticationMethods() {MailBee.AuthenticationMethods.None, CType(4095, MailBee.AuthenticationMethods), CType(8, MailBee.AuthenticationMethods), CType(32, MailBee.AuthenticationMethods), CType(128, MailBee.AuthenticationMethods)}

    ''' <summary>
    ''' Returns "ok" when every address succeeded, otherwise the last failure or warning text; an
    ''' empty string comes back when InitializeMailBee returns False. sToName is comma-separated and
    ''' needs one name per non-blank address in sTo.
    ''' </summary>
    Public Function sendMail(ByVal sysParams As String(), ByVal sWatchFile As String, ByVal sTo As String, ByVal sToName As String, ByVal sCC As String, ByVal sBcc As String, ByVal sSubject As String, ByVal sCText As String, ByVal sCHtml As String, ByVal sAtts As String, ByVal sDocID As String, ByVal booSms As Boolean, ByVal booMerge As Boolean, ByVal booBCC As Boolean) As String
        Dim rtnStr As String = ""
        Try
            MailBee.Global.TcpBufSize = 1024 * 1024

            If InitializeMailBee() Then
                ' Both lists are cleared on each call, so a changed mSmtpServer replaces the
                ' previous relay instead of being added to it.
                mailer.DnsServers.Clear()
                mailer.SmtpServers.Clear()

                ' An empty server name switches to MX delivery, where msgsToSend is later set by
                ' OnMessageMXLookupDone.
                If mSmtpServer.Length = 0 Then
                    rtnStr = "No SMTP relay server specified, will attempt to send via DNS MX lookup." & vbCrLf & "If your host does not have all the DNS records set, anti-spam software on the receipient e-mail server may reject your e-mail."
                    Me.mailer.DnsServers.Autodetect()
                Else

                    ' An mSmtpSecureAuth outside 0 to 4 throws here, and the outer Catch appends
                    ' that message to the return value.
                    If authMethodArray(mSmtpSecureAuth) = MailBee.AuthenticationMethods.None Then
                        rtnStr = "SMTP authentication is not used. In this mode," & vbCrLf & "most mail servers will allow sending to local recipients only."
                    End If

                    mailer.SmtpServers.Add(mSmtpServer, mSmtpUser, mSmtpPassword, authMethodArray(mSmtpSecureAuth))
                    msgsToSend = 1
                End If

                Try
                    Dim sSql As String = ""
                    ' Sign type becomes 2 when merging and 1 otherwise; the "<>" condition leaves
                    ' rows already in that state untouched. This runs before any mail is sent, so
                    ' it persists even if sending fails later.
                    If sDocID <> "" Then
                        If booMerge Then
                            sSql = "update TNB_CONTRACT set CT_SIGN_TYPE=2 where CT_ID='" & sDocID.Replace("'", "''") & "' and CT_SIGN_TYPE<>2"
                            AppDB.getDataSet(sysParams, sSql, Nothing)
                        Else
                            sSql = "update TNB_CONTRACT set CT_SIGN_TYPE=1 where CT_ID='" & sDocID.Replace("'", "''") & "' and CT_SIGN_TYPE<>1"
                            AppDB.getDataSet(sysParams, sSql, Nothing)
                        End If
                    End If

                    ' Counts only non-blank addresses, because blank entries reach Continue For
                    ' before the increment. With "a@x;;b@y" and "A,B", a@x maps to A and b@y to B.
                    Dim sCount As Integer = 0
                    ' In BCC mode one message carries the whole list, so this ensures Send runs
                    ' once while the SMS and log steps still run for each address.
                    Dim booBCC_First As Boolean = False
                    Dim booFailed As Boolean = False

                    For Each sStrEmail As String In sTo.Split(";")
                        If sStrEmail.Trim = "" Then Continue For
                        mailer.From.AsString = mSmtpFrom
                        ' Normal mode sends one message per address and copies sBcc to each; BCC
                        ' mode puts the entire sTo string in Bcc and leaves To empty.
                        If Not booBCC Then
                            mailer.To.AsString = sStrEmail  '指定收件人
                            mailer.Bcc.AsString = sBcc
                        Else
                            mailer.To.AsString = ""  '指定收件人
                            mailer.Bcc.AsString = sTo
                        End If
                        mailer.Cc.AsString = sCC
                        mailer.Subject = sSubject

                        ' The unused body is emptied because the reused mailer would otherwise
                        ' keep the previous call's text.
                        If mSmtpHtml Then
                            mailer.Message.BodyPlainText = String.Empty
                            mailer.Message.BodyHtmlText = sCHtml
                        Else
                            mailer.Message.BodyPlainText = sCText
                            mailer.Message.BodyHtmlText = String.Empty
                        End If

                        ' The mailer is reused for every address and every call, so clearing
                        ' prevents files from an earlier iteration or call from being sent again.
                        mailer.Message.Attachments.Clear()
                        ' Empty segments, such as the one after a trailing semicolon, are skipped.
                        If sAtts <> "" Then
                            For Each sAtt As String In sAtts.Split(";")
                                If sAtt = "" Then Continue For
                                mailer.Message.Attachments.Add(sAtt)
                            Next
                        End If

                        ' Turns False when the SMS fails, which skips both this address's e-mail
                        ' and its log row, and the code row is not saved.
                        Dim isSend As Boolean = True
                        If booSms Then
                            ' "top 1" returns at most one row, so the loop below runs at most once
                            ' per address.
                            Dim sSmsSql As String = "select top 1 USER_MOBIL,USER_EMAIL from TNB_USER where USER_EMAIL in ('" & sStrEmail.Replace("'", "''") & "') and USER_MOBIL<>''"
                            Dim smsDs As DataSet = AppDB.getDataSet(sysParams, sSmsSql, Nothing)
                            If smsDs.Tables(0).Rows.Count > 0 Then
                                Dim codeDs As DataSet = AppDB.GetStruct(sysParams, "TNB_SAFE_CODE", "", Nothing)
                                For Each sRow As DataRow In smsDs.Tables(0).Rows
                                    Dim sMobilNo As String = sRow("USER_MOBIL").ToString
                                    If sMobilNo = "" Then Continue For
                                    Dim sNewRow As DataRow = codeDs.Tables(0).NewRow
                                    ' Four bytes, the amount ToUInt32 reads.
                                    Dim randBytes(3) As Byte
                                    Using rng As New System.Security.Cryptography.RNGCryptoServiceProvider
                                        rng.GetBytes(randBytes)
                                    End Using
                                    ' The unsigned value is reduced to 0 to 999998 and zero-padded
                                    ' to six digits: 1234567 Mod 999999 = 234568, giving "234568",
                                    ' and 42 gives "000042".
                                    Dim strRand As String = Format(CLng(BitConverter.ToUInt32(randBytes, 0)) Mod 999999, "000000")
                                    Dim sContent As String = "短信验证码为:" & strRand & "，请在回复邮件时填上验证码！示例公司"
                                    Dim smsSend As New AliSmsSend
                                    Dim sRes As String = smsSend.sendSms(sMobilNo, sContent, "智能合同", "SMS_TEMPLATE_CODE")
                                    Dim sFile As String = ""
                                    Dim hash01 As String = ""
                                    Dim afile As String = ""
                                    ' Only when sAtts has a semicolon: the second-to-last segment
                                    ' is taken, so "a.pdf;b.pdf;" picks "b.pdf" and "a.pdf;b.pdf"
                                    ' picks "a.pdf". Its SHA1 is stored, and a copy is uploaded
                                    ' under a new GUID name that keeps the extension.
                                    If sAtts.IndexOf(";") > -1 Then
                                        afile = sAtts.Split(";")(sAtts.Split(";").Length - 2)
                                        sFile = "Contract\FormalVersion\" & basFunction.GetNewGUID & IO.Path.GetExtension(afile)
                                        hash01 = computeMD5andSHA1.SHA1File(afile)
                                        FileServer.uploadFileFromWS(sysParams, "root", sFile, afile, Nothing, "")
                                    End If

                                    sNewRow("SC_ID") = basFunction.GetNewGUID
                                    sNewRow("SC_DOC_ID") = sDocID
                                    sNewRow("SC_MOBILE") = sMobilNo
                                    sNewRow("SC_EMAIL") = sRow("USER_EMAIL").ToString
                                    sNewRow("SC_CODE") = strRand
                                    ' Only the exact reply "OK" counts as success; any other reply
                                    ' is stored as content and becomes the return text.
                                    If sRes = "OK" Then
                                        sNewRow("SC_FLAG") = 1
                                        sNewRow("SC_CONTENT") = sContent
                                    Else
                                        isSend = False
                                        booFailed = True
                                        sNewRow("SC_FLAG") = -1
                                        rtnStr = "短信发送失败：" & sRes
                                        sNewRow("SC_CONTENT") = rtnStr
                                    End If

                                    sNewRow("SC_FILE") = sFile
                                    sNewRow("SC_HASH_01") = hash01
                                    ' Uses the same position as the mail log below; too few names
                                    ' throw IndexOutOfRangeException, which ends the loop through
                                    ' the outer Catch.
                                    sNewRow("SC_SIGN_NAME") = sToName.Split(",")(sCount)

                                    If booMerge Then
                                        sNewRow("SC_MERGE") = 1
                                    Else
                                        sNewRow("SC_MERGE") = 0
                                    End If
                                    codeDs.Tables(0).Rows.Add(sNewRow)
                                Next

                                ' The code row is saved only when the SMS succeeded; with at most
                                ' one row, isSend reflects that single send.
                                If isSend Then AppDB.AddNew(sysParams, codeDs, Nothing)
                            End If
                        End If

                        If isSend Then
                            ' The first address whose SMS step passes triggers the single BCC
                            ' send; later addresses only get logged.
                            If booBCC Then
                                If Not booBCC_First Then
                                    mailer.Send()
                                End If
                                booBCC_First = True
                            Else
                                mailer.Send()
                            End If

                            Dim flag As Integer = 0
                            ' Refused recipients mark the row -1 and set booFailed, so a later
                            ' clean address cannot overwrite the failure text with "ok".
                            If mailer.GetRefusedRecipients.Count > 0 Then
                                rtnStr = "The message was sent successfully to at least one recipient." & vbCrLf _
                                    & "However, it could not have been delivered to the following recipients:" _
                                    & vbCrLf & mailer.GetRefusedRecipients.ToString()
                                flag = -1
                                booFailed = True
                            Else
                                ' A failure of an earlier address is kept.
                                If Not booFailed Then rtnStr = "ok"
                                flag = 1
                            End If

                            ' One log row per processed address. MS_ATT counts split segments, so
                            ' "a;b;" stores 3 and an empty sAtts stores 1.
                            Dim mailDs As DataSet = AppDB.GetStruct(sysParams, "TNB_MAIL_S", "", Nothing)
                            Dim addRow As DataRow = mailDs.Tables(0).NewRow
                            addRow("MS_ID") = basFunction.GetNewGUID
                            addRow("MS_SENDER") = mSmtpFrom
                            addRow("MS_TO") = sStrEmail
                            addRow("MS_TO_NAME") = sToName.Split(",")(sCount)
                            addRow("MS_CC") = sCC
                            addRow("MS_BCC") = sBcc
                            addRow("MS_SEND_NAME") = mSmtpFromName
                            addRow("MS_SUBJECT") = sSubject
                            addRow("MS_CONTENT") = sCText
                            addRow("MS_CONTENT_HTML") = sCHtml
                            addRow("MS_ATT") = sAtts.Split(";").Length
                            addRow("MS_ATTS") = sAtts
                            ' sysParams must hold at least two entries; the second is stored as
                            ' the sending user.
                            addRow("MS_USER") = sysParams(1)
                            addRow("MS_UNION_ID") = ""
                            addRow("MS_DOC_ID") = sDocID
                            addRow("MS_FLAG") = flag
                            mailDs.Tables(0).Rows.Add(addRow)
                            AppDB.AddNew(sysParams, mailDs, Nothing)
                        End If
                        sCount += 1
                    Next


                Catch ex As MailBeeException
                    ' Any MailBee error ends the whole loop, so remaining addresses are neither
                    ' mailed nor logged. Disconnecting leaves the shared mailer closed for the
                    ' next call.
                    If Not aborted Then
                        ' Ensure connection is closed.
                        If mailer.IsConnected Then
                            Try
                                mailer.Disconnect()
                            Catch e As MailBeeException
                                rtnStr = e.Message
                            End Try
                        End If
                    End If
                    ' Replaces any message from the disconnect attempt, so the original error is
                    ' what gets returned.
                    rtnStr = ex.Message
                    If TypeOf ex Is MailBeeConnectionException Then
                        rtnStr = rtnStr & _
                            "Typical reason is blocked SMTP port. The port may be blocked by" & vbCrLf _
                            & "firewall, antispam or antivirus software installed on your system or your ISP's network."

                    End If
                End Try
            End If

        Catch ex As Exception
            ' Appends to text already set, such as the no-authentication notice, rather than
            ' replacing it.
            rtnStr = rtnStr & ex.Message
        End Try
        ' rtnStr holds the last failure, or else the outcome of the last address processed.
        Return rtnStr
    End Function

    ''' <summary>
    ''' Builds the mailer only when none exists; later calls return True without touching it, so
    ''' changing mLicenseKey or mFolder after the first call has no effect.
    ''' </summary>
    Private Function InitializeMailBee() As Boolean
        If mailer Is Nothing Then
            Try
                MailBee.Global.LicenseKey = mLicenseKey
                mailer = New MailBee.SmtpMail.Smtp()
                mailer.Log.Enabled = False
                ' Logging is off, but the file path and format are prepared under mFolder.
                mailer.Log.Filename = mFolder & "\log.txt"
                mailer.Log.Format = CType(2, LogFormatOptions)

                AddHandler mailer.MessageMXLookupDone, AddressOf OnMessageMXLookupDone
                AddHandler mailer.MessageDataChunkSent, AddressOf OnMessageDataChunkSent

                mailer.MaxThreadCount = -1
                Return True
            Catch ex As MailBeeException

                Return False
            End Try
        End If

        Return True
    End Function

    ''' <summary>
    ''' Each successful domain receives its own copy, so the total is domains times message size: 3
    ''' domains of 20,000 bytes give 60,000. The sent counter is reset for the new message.
    ''' </summary>
    Private Sub OnMessageMXLookupDone(ByVal sender As Object, ByVal e As MailBee.SmtpMail.SmtpMessageMXLookupDoneEventArgs)
        Me.msgsToSend = e.SuccessfulDomains.Count ' Each domain is a separate message
        Me.totalBytesSent = 0
        Me.totalBytesToSend = msgsToSend * e.MailMessage.Size
    End Sub

    ''' <summary>
    ''' A single message uses MailBee's per-message totals; otherwise bytes add up across all
    ''' copies, so 30,000 of 60,000 gives 50. The value is capped at 100.
    ''' </summary>
    Private Sub OnMessageDataChunkSent(ByVal sender As Object, ByVal e As MailBee.SmtpMail.SmtpMessageDataChunkSentEventArgs)
        Dim progress As Int64
        If msgsToSend = 1 Then
            progress = CType(e.TotalBytesSent * 100L / e.DataTotalLength, Long)
        Else
            Me.totalBytesSent += e.BytesJustSent
            progress = CType(totalBytesSent * 100L / totalBytesToSend, Long)
        End If
        If progress > 100 Then
            progress = 100
        End If
    End Sub

End Class
