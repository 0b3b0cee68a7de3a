Imports System.Net.Http
Imports System.Net.Mail
Imports System.Text
Imports MailKit.Security
Imports MimeKit
Imports Newtonsoft.Json.Linq
Imports Valtatia.Logging
Imports Valtatia.OAuth2.Core
Imports Valtatia.OAuth2.Desktop
Imports Valtatia.OAuth2.Smtp

''' <summary>
''' The email settings the service loads at start. Sends that name no settings reload them first,
''' so the other modes see the saved settings too.
''' </summary>
Public Module EmailSettings
    Public ReadOnly SMTPServer As New EmailProcessor.ConfigContainerSmtp
    Public ReadOnly NotificationEmail As New EmailProcessor.NotificationSender
End Module

''' <summary>
''' Sends mail with the chosen method: SMTP (no auth, user/password or Microsoft OAuth2), the
''' Microsoft Graph API or the Gmail API; and signs in the OAuth2 accounts these use.
''' </summary>
Public Class EmailProcessor

    Private Shared ReadOnly s_httpClient As New HttpClient

    Public Class ConfigContainerSmtp
        Public Property SMTPAuthMethod As SmtpAuthMethod
        Public Property SMTPServer As String
        Public Property SMTPPort As Integer
        Public Property SMTPEncryptionMethod As EncryptionMethod
        Public Property SMTPUser As String
        Public Property SMTPPassword As String
        Public Property SMTPEmailFrom As String
        Public Property SMTPBypassSslErrors As Boolean

        Public Shared Function LoadFromSettings() As ConfigContainerSmtp
            Dim config As New ConfigContainerSmtp
            config.Load()
            Return config
        End Function

        Public Sub Load()
            ' Plaintext, the settings' default, is the plain user/password login.
            SMTPAuthMethod = If(Settings.EmailAuthMethod = SmtpAuthMethod.Plaintext, SmtpAuthMethod.User, Settings.EmailAuthMethod)
            SMTPServer = Settings.EmailServer
            SMTPPort = Settings.EmailPort
            SMTPEncryptionMethod = Settings.EmailEncryption
            SMTPUser = Settings.EmailUsername
            SMTPPassword = Settings.EmailPassword
            SMTPEmailFrom = Settings.EmailSender
            SMTPBypassSslErrors = Settings.EmailBypassSslErrors
        End Sub

        ''' <summary>Writes into Settings; saving the file is the settings screen's job.</summary>
        Public Sub SaveToSettings()
            Settings.EmailAuthMethod = SMTPAuthMethod
            Settings.EmailServer = SMTPServer
            Settings.EmailPort = SMTPPort
            Settings.EmailEncryption = SMTPEncryptionMethod
            Settings.EmailUsername = SMTPUser
            Settings.EmailPassword = SMTPPassword
            Settings.EmailSender = SMTPEmailFrom
            Settings.EmailBypassSslErrors = SMTPBypassSslErrors
        End Sub
    End Class

    ''' <summary>The sender given to a message that has none.</summary>
    Public Class NotificationSender
        Public Property Address As String

        Public Sub Load()
            Address = Settings.EmailSender
        End Sub
    End Class

    ''' <summary>
    ''' Sends mmMessage with config (the saved settings when Nothing) and, for the OAuth2 methods,
    ''' keyStore (the method's saved store when Nothing).
    ''' </summary>
    Public Shared Async Function SendAsync(mmMessage As MailMessage, config As ConfigContainerSmtp, keyStore As OAuth2KeyStore) As Task
        If config Is Nothing Then
            SMTPServer.Load()
            NotificationEmail.Load()
            config = SMTPServer
            If mmMessage.From Is Nothing Then mmMessage.From = New MailAddress(NotificationEmail.Address)
        End If
        If keyStore Is Nothing Then keyStore = GetKeyStore(config.SMTPAuthMethod)

        Dim mmMime = MimeMessage.CreateFromMailMessage(mmMessage)

        Select Case config.SMTPAuthMethod
            Case SmtpAuthMethod.OAuth2MicrosoftGraphApi, SmtpAuthMethod.OAuth2GoogleGmail
                ' Graph takes the MIME message base64-encoded as text; Gmail as base64url JSON.
                Dim strMime As String
                Using msMime As New System.IO.MemoryStream
                    mmMime.WriteTo(msMime)
                    strMime = Convert.ToBase64String(msMime.ToArray())
                End Using
                Dim hcBody As HttpContent = If(config.SMTPAuthMethod = SmtpAuthMethod.OAuth2MicrosoftGraphApi,
                    New StringContent(strMime, Encoding.ASCII, "text/plain"),
                    New StringContent(New JObject From {{"raw", strMime.TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)}}.ToString(), Encoding.UTF8, "application/json"))
                Using hrmRequest As New HttpRequestMessage(HttpMethod.Post, keyStore.Provider.ApiEndpoint) With {.Content = hcBody}
                    hrmRequest.Headers.Authorization = New Headers.AuthenticationHeaderValue("Bearer", Await keyStore.GetAccessTokenAsync())
                    Using hrmResponse = Await s_httpClient.SendAsync(hrmRequest)
                        If Not hrmResponse.IsSuccessStatusCode Then
                            Throw New InvalidOperationException($"Sending failed: {CInt(hrmResponse.StatusCode)} {Await hrmResponse.Content.ReadAsStringAsync()}")
                        End If
                    End Using
                End Using

            Case Else
                Dim strServer = config.SMTPServer
                Dim intPort = config.SMTPPort
                If config.SMTPAuthMethod = SmtpAuthMethod.OAuth2Microsoft Then
                    Dim uriSmtp As New Uri(keyStore.Provider.ApiEndpoint)
                    strServer = uriSmtp.Host
                    intPort = uriSmtp.Port
                End If
                Using scClient As New MailKit.Net.Smtp.SmtpClient
                    If config.SMTPBypassSslErrors Then scClient.ServerCertificateValidationCallback = Function(s, c, ch, e) True
                    Await scClient.ConnectAsync(strServer, intPort,
                        If(config.SMTPEncryptionMethod = EncryptionMethod.SSL, SecureSocketOptions.SslOnConnect,
                        If(config.SMTPEncryptionMethod = EncryptionMethod.STARTTLS, SecureSocketOptions.StartTls, SecureSocketOptions.None)))
                    If config.SMTPAuthMethod = SmtpAuthMethod.User Then
                        Await scClient.AuthenticateAsync(config.SMTPUser, config.SMTPPassword)
                    ElseIf config.SMTPAuthMethod = SmtpAuthMethod.OAuth2Microsoft Then
                        Await scClient.AuthenticateAsync(New SaslMechanismOAuth2(TryGetUsernameFromToken(keyStore.Token), Await keyStore.GetAccessTokenAsync()))
                    End If
                    Await scClient.SendAsync(mmMime)
                    Await scClient.DisconnectAsync(True)
                End Using
        End Select
    End Function

    ''' <summary>
    ''' Splits a ';' or ',' separated list. Entries that are no address are left out, logged and
    ''' added to lstInvalid when one is given.
    ''' </summary>
    Public Shared Function ParseEmailAddresses(strAddresses As String, lstInvalid As List(Of String)) As List(Of MailAddress)
        Dim lstResult As New List(Of MailAddress)
        For Each strEntry In If(strAddresses, String.Empty).Split({";"c, ","c}, StringSplitOptions.RemoveEmptyEntries)
            If String.IsNullOrWhiteSpace(strEntry) Then Continue For
            Try
                lstResult.Add(New MailAddress(strEntry.Trim()))
            Catch ex As FormatException
                Log.LogWarning($"Skipped the invalid email address ""{strEntry.Trim()}"".")
                lstInvalid?.Add(strEntry.Trim())
            End Try
        Next
        Return lstResult
    End Function

    ''' <summary>The saved key store of an OAuth2 method; Nothing for the others.</summary>
    Public Shared Function GetKeyStore(method As SmtpAuthMethod) As OAuth2KeyStore
        Select Case method
            Case SmtpAuthMethod.OAuth2Microsoft
                Return OAuth2KeyStore.Load("MicrosoftSmtp", OAuth2Provider.Microsoft("offline_access openid email https://outlook.office.com/SMTP.Send", "smtp://smtp.office365.com:587"))
            Case SmtpAuthMethod.OAuth2MicrosoftGraphApi
                Return OAuth2KeyStore.Load("MicrosoftGraph", OAuth2Provider.Microsoft("offline_access openid email https://graph.microsoft.com/Mail.Send", "https://graph.microsoft.com/v1.0/me/sendMail"))
            Case SmtpAuthMethod.OAuth2GoogleGmail
                Return OAuth2KeyStore.Load("GoogleGmail", OAuth2Provider.Google("openid email https://www.googleapis.com/auth/gmail.send", "https://gmail.googleapis.com/gmail/v1/users/me/messages/send"))
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' The account named in the token's ID token (preferred_username, else email); Nothing when
    ''' there is none.
    ''' </summary>
    Public Shared Function TryGetUsernameFromToken(token As OAuth2Token) As String
        Try
            Dim strPayload = token.IdToken.Split("."c)(1).Replace("-"c, "+"c).Replace("_"c, "/"c)
            Dim joClaims = JObject.Parse(Encoding.UTF8.GetString(Convert.FromBase64String(strPayload.PadRight(strPayload.Length + (4 - strPayload.Length Mod 4) Mod 4, "="c))))
            Return If(joClaims.Value(Of String)("preferred_username"), joClaims.Value(Of String)("email"))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Signs the account in through the browser, keeps its token in keyStore and returns the
    ''' account's address (Nothing when the token names none).
    ''' </summary>
    Public Shared Async Function AuthorizeAsync(method As SmtpAuthMethod, owner As IWin32Window, keyStore As OAuth2KeyStore) As Task(Of String)
        Await OAuth2Server.AuthorizeAsync(keyStore)
        Return TryGetUsernameFromToken(keyStore.Token)
    End Function

End Class
