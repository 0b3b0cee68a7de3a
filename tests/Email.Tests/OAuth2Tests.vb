Imports System.Net.Http
Imports PelneLor
Imports Valtatia.OAuth2.Core
Imports Valtatia.OAuth2.Desktop
Imports Valtatia.OAuth2.Smtp
Imports Xunit

Public Class OAuth2Tests

    <Fact>
    Public Async Function SignsInThenRefreshesExpiredToken() As Task
        Dim port = Servers.FreePort()
        OAuth2Folder = Servers.TempFolder()
        Using signIn = Servers.StartSignIn(port, "sender@example.test", Servers.TempFolder())
            Try
                Dim keyStore = EmailProcessor.GetKeyStore(SmtpAuthMethod.OAuth2Microsoft)
                keyStore.Provider.AuthorizeEndpoint = $"http://127.0.0.1:{port}/common/oauth2/v2.0/authorize"
                keyStore.Provider.TokenEndpoint = $"http://127.0.0.1:{port}/common/oauth2/v2.0/token"
                ' The browser: follows the sign-in page's redirect back to the loopback listener.
                Using browser As New HttpClient
                    OAuth2Server.OpenBrowser = Sub(url) browser.GetAsync(url)

                    Assert.Equal("sender@example.test", Await EmailProcessor.AuthorizeAsync(SmtpAuthMethod.OAuth2Microsoft, Nothing, keyStore))
                End Using
                Dim firstAccess = keyStore.Token.AccessToken
                Assert.NotNull(keyStore.Token.RefreshToken)

                keyStore.Token.ExpiresUtc = DateTime.UtcNow.AddMinutes(-1)
                Dim refreshed = Await keyStore.GetAccessTokenAsync()

                Assert.NotEqual(firstAccess, refreshed)
                Dim saved = EmailProcessor.GetKeyStore(SmtpAuthMethod.OAuth2Microsoft)
                Assert.Equal(refreshed, saved.Token.AccessToken)
                Assert.True(saved.Token.ExpiresUtc > DateTime.UtcNow.AddMinutes(30))
            Finally
                signIn.Kill()
            End Try
        End Using
    End Function

End Class
