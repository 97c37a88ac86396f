' Sends one mail run with MailSendOne. Arguments are key=value: db, user, server, auth, from, to,
' names, cc, bcc, subject, text, html, atts, doc, sms, merge, bccmode ("1" is True).
Module Program
    Sub Main(args As String())
        Dim a As New Dictionary(Of String, String)
        For Each sArg As String In args
            Dim i As Integer = sArg.IndexOf("=")
            If i > 0 Then a(sArg.Substring(0, i)) = sArg.Substring(i + 1)
        Next
        Dim arg = Function(k As String) If(a.ContainsKey(k), a(k), "")
        Dim sysParams As String() = {"Data Source=" & arg("db"), arg("user")}
        DBBase.AppDB.getDataSet(sysParams, IO.File.ReadAllText(IO.Path.Combine(AppContext.BaseDirectory, "schema.sql")), Nothing)

        Dim sender As New MailEngine.MailSendOne
        If a.ContainsKey("server") Then sender.mSmtpServer = a("server")
        If a.ContainsKey("auth") Then sender.mSmtpSecureAuth = CInt(a("auth"))
        If a.ContainsKey("from") Then sender.mSmtpFrom = a("from")
        sender.mSmtpHtml = a.ContainsKey("html")
        Console.WriteLine(sender.sendMail(sysParams, "", arg("to"), arg("names"), arg("cc"), arg("bcc"), arg("subject"), arg("text"), arg("html"),
                                          arg("atts"), arg("doc"), arg("sms") = "1", arg("merge") = "1", arg("bccmode") = "1"))
    End Sub
End Module
