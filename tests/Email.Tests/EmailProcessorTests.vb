Imports System.IO
Imports System.Net.Mail
Imports PelneLor
Imports Valtatia.OAuth2.Smtp
Imports Xunit

Public Class EmailProcessorTests

    <Fact>
    Public Sub ConfigRoundTripsThroughSettings()
        ' A fresh clsSettings replaces Settings, so the values saved here start from defaults.
        Settings = New clsSettings
        Dim config = New EmailProcessor.ConfigContainerSmtp With {
            .SMTPAuthMethod = SmtpAuthMethod.OAuth2GoogleGmail, .SMTPServer = "mail.example.test", .SMTPPort = 465,
            .SMTPEncryptionMethod = EncryptionMethod.SSL, .SMTPUser = "u", .SMTPPassword = "p", .SMTPEmailFrom = "from@example.test", .SMTPBypassSslErrors = True}
        ' SaveToSettings writes into Settings, which LoadFromSettings then reads back.
        config.SaveToSettings()

        Dim loaded = EmailProcessor.ConfigContainerSmtp.LoadFromSettings()

        ' All eight fields are joined by pipes, so one failed comparison shows every value at
        ' once.
        Assert.Equal("mail.example.test|465|SSL|u|p|from@example.test|True|OAuth2GoogleGmail",
                     $"{loaded.SMTPServer}|{loaded.SMTPPort}|{loaded.SMTPEncryptionMethod}|{loaded.SMTPUser}|{loaded.SMTPPassword}|{loaded.SMTPEmailFrom}|{loaded.SMTPBypassSslErrors}|{loaded.SMTPAuthMethod}")
        ' A fresh clsSettings defaults EmailAuthMethod to Plaintext.
        Assert.Equal(SmtpAuthMethod.Plaintext, New clsSettings().EmailAuthMethod)
        Settings = New clsSettings
        ' The settings' default Plaintext is shown and sent as the user/password login.
        Assert.Equal(SmtpAuthMethod.User, EmailProcessor.ConfigContainerSmtp.LoadFromSettings().SMTPAuthMethod)
    End Sub

    <Fact>
    Public Sub ParseEmailAddressesSkipsAndReportsBadEntries()
        Dim invalid As New List(Of String)

        ' Entries are split on ";" and ",". The trimmed bad entry is reported, the display-name
        ' form yields its address, and the empty piece after the trailing comma is dropped without
        ' a report.
        Dim parsed = EmailProcessor.ParseEmailAddresses("a@example.test; not an address ;Bee <b@example.test>,", invalid)

        Assert.Equal({"a@example.test", "b@example.test"}, parsed.Select(Function(a) a.Address))
        Assert.Equal({"not an address"}, invalid)
    End Sub

    <Fact>
    Public Async Function SendsThroughSmtpWithAttachment() As Task
        ' A free port and a temporary maildir let the local SMTP server run alongside other tests.
        Dim port = Servers.FreePort(), maildir = Path.Combine(Servers.TempFolder(), "maildir")
        Using smtp = Servers.StartSmtp(port, maildir)
            Try
                Dim config = New EmailProcessor.ConfigContainerSmtp With {
                    .SMTPAuthMethod = SmtpAuthMethod.NoAuth, .SMTPServer = "127.0.0.1", .SMTPPort = port, .SMTPEncryptionMethod = EncryptionMethod.None}
                Using msg As New MailMessage("from@example.test", "to@example.test", "Report 7", "See attached.")
                    msg.Attachments.Add(New Attachment(New MemoryStream(Text.Encoding.ASCII.GetBytes("col1,col2")), "report.csv", "text/csv"))

                    Await EmailProcessor.SendAsync(msg, config, Nothing)
                End Using

                Dim received = Servers.Mail(maildir)
                Assert.Contains("Subject: Report 7", received)
                Assert.Contains("Content-Type: text/csv; name=report.csv", received)
                ' The attachment body travels base64-encoded in the MIME message, so the check
                ' looks for the encoded bytes.
                Assert.Contains(Convert.ToBase64String(Text.Encoding.ASCII.GetBytes("col1,col2")), received)
            Finally
                ' Kill sits in Finally, so the server stops even when an assertion fails.
                smtp.Kill()
            End Try
        End Using
    End Function

End Class
