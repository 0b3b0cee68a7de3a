Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports Valtatia.OAuth2.Core

Namespace Desktop

    ''' <summary>
    ''' Authorization-code sign-in in the user's browser, with the answer taken by a listener on a
    ''' loopback port.
    ''' </summary>
    Public Class OAuth2Server

        ''' <summary>
        ''' Keeps the waiting sign-in's listener so Stopping can close it. It holds only one
        ''' listener, so a second concurrent sign-in replaces the first here.
        ''' </summary>
        Private Shared s_hlListener As HttpListener

        ''' <summary>Opens the sign-in page; the system browser unless replaced.</summary>
        Public Shared Property OpenBrowser As Action(Of String) =
            Sub(strUrl)
                ' Mono's shell execute opens no URL on Linux; xdg-open does.
                If Environment.OSVersion.Platform = PlatformID.Unix Then
                    ' The quotes keep the whole URL, with its & separators, as one argument.
                    Process.Start("xdg-open", """" & strUrl & """")
                Else
                    Process.Start(strUrl)
                End If
            End Sub

        Public Shared Async Function AuthorizeAsync(ksStore As OAuth2KeyStore) As Task
            ' Port 0 makes the system pick a free port. The listener is stopped right after the
            ' port is read, so HttpListener can take that port.
            Dim tlPort As New TcpListener(IPAddress.Loopback, 0)
            tlPort.Start()
            Dim strRedirect = $"http://127.0.0.1:{DirectCast(tlPort.LocalEndpoint, IPEndPoint).Port}/"
            tlPort.Stop()

            ' Checked when the redirect arrives, to tie it to this request.
            Dim strState = Guid.NewGuid().ToString("N")
            Dim hlListener As New HttpListener
            hlListener.Prefixes.Add(strRedirect)
            hlListener.Start()
            s_hlListener = hlListener
            Try
                ' The access_type=offline and prompt=consent parameters ask the provider to return
                ' a refresh token.
                OpenBrowser.Invoke($"{ksStore.Provider.AuthorizeEndpoint}?response_type=code&client_id={Uri.EscapeDataString(ksStore.Provider.ClientId)}" &
                            $"&redirect_uri={Uri.EscapeDataString(strRedirect)}&scope={Uri.EscapeDataString(ksStore.Provider.Scope)}" &
                            $"&state={strState}&access_type=offline&prompt=consent")

                ' Stopping() closes the listener, which ends this wait with an exception.
                Dim hlcContext = Await hlListener.GetContextAsync()
                Dim strCode = hlcContext.Request.QueryString("code")
                ' The provider's error takes precedence. Otherwise a state that differs from the
                ' one sent becomes "state mismatch", and a matching state leaves this as Nothing.
                Dim strError = If(hlcContext.Request.QueryString("error"), If(hlcContext.Request.QueryString("state") <> strState, "state mismatch", Nothing))
                Dim abytPage = Encoding.UTF8.GetBytes(If(strError Is Nothing, "Signed in. You can close this window.", "Sign-in failed: " & strError))
                hlcContext.Response.ContentType = "text/plain; charset=utf-8"
                hlcContext.Response.OutputStream.Write(abytPage, 0, abytPage.Length)
                ' The browser gets its page before any exception is thrown, so the user sees the
                ' result either way.
                hlcContext.Response.Close()
                If strError IsNot Nothing OrElse strCode Is Nothing Then Throw New InvalidOperationException("Sign-in failed: " & If(strError, "no code"))

                Await ksStore.RequestTokenAsync(New Dictionary(Of String, String) From {
                    {"grant_type", "authorization_code"}, {"code", strCode}, {"redirect_uri", strRedirect}})
            Finally
                ' Runs on success, on failure and when Stopping has closed the listener.
                hlListener.Close()
                s_hlListener = Nothing
            End Try
        End Function

        ''' <summary>Ends a sign-in still waiting for the browser.</summary>
        Public Shared Sub Stopping()
            ' Closing makes the pending GetContextAsync throw. It does nothing when no sign-in is
            ' waiting.
            s_hlListener?.Close()
        End Sub

    End Class

End Namespace
