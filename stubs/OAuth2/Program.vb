' Stand-in for the OAuth2 sign-in services of Microsoft (login.microsoftonline.com) and Google
' (accounts.google.com, oauth2.googleapis.com) and for the two mail APIs the program sends through
' with their tokens: Microsoft Graph me/sendMail and Gmail users/me/messages/send.
' The authorize request signs in the one account given on the command line (or the login_hint)
' and redirects to the caller's loopback address with a code; the token endpoint swaps codes and
' refresh tokens for tokens it issues; the send calls check the bearer token and keep each message
' as an .eml file in the mail folder.
' Usage: mono OAuth2StandIn.exe [port=5090] [account=sender@example.test] [mailFolder=./received]
'        listens on http://127.0.0.1:port/ only; requests are told apart by the end of their path.
Imports System.IO
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json.Linq

Module Program

    Private Account As String
    Private MailFolder As String
    ' code -> account|redirect_uri|scope, refresh token -> account|scope, access token -> account
    Private ReadOnly Codes As New Dictionary(Of String, String())
    Private ReadOnly RefreshTokens As New Dictionary(Of String, String())
    Private ReadOnly AccessTokens As New Dictionary(Of String, String)

    Sub Main(args As String())
        Dim port = If(args.Length > 0, CInt(args(0)), 5090)
        Account = If(args.Length > 1, args(1), "sender@example.test")
        MailFolder = Path.GetFullPath(If(args.Length > 2, args(2), "received"))
        Directory.CreateDirectory(MailFolder)
        Dim listener As New HttpListener
        listener.Prefixes.Add($"http://127.0.0.1:{port}/")
        listener.Start()
        Console.WriteLine($"OAuth2 stand-in on http://127.0.0.1:{port}/ signing in {Account}, mail to {MailFolder}")
        Do
            Dim ctx = listener.GetContext()
            Try
                Handle(ctx)
            Catch ex As Exception
                Reply(ctx, 500, New JObject From {{"error", "server_error"}, {"error_description", ex.Message}})
            End Try
        Loop
    End Sub

    Private Sub Handle(ctx As HttpListenerContext)
        Dim req = ctx.Request
        Dim p = req.Url.AbsolutePath.TrimEnd("/"c)
        Dim body = New StreamReader(req.InputStream).ReadToEnd()
        Console.WriteLine($"{req.HttpMethod} {p}")
        SyncLock Codes
            If p.EndsWith("/authorize") OrElse p.EndsWith("/auth") Then
                Dim redirect = req.QueryString("redirect_uri")
                If redirect Is Nothing OrElse Not New Uri(redirect).IsLoopback Then
                    Reply(ctx, 400, New JObject From {{"error", "invalid_request"}}) : Return
                End If
                Dim code = NewKey()
                Codes(code) = {If(req.QueryString("login_hint"), Account), redirect, req.QueryString("scope")}
                ctx.Response.Redirect($"{redirect}?code={code}&state={Uri.EscapeDataString(If(req.QueryString("state"), ""))}")
                ctx.Response.Close()
            ElseIf p.EndsWith("/token") AndAlso req.HttpMethod = "POST" Then
                Dim form = Web.HttpUtility.ParseQueryString(body)
                Dim grant As String() = Nothing
                If form("grant_type") = "authorization_code" AndAlso Codes.TryGetValue(If(form("code"), ""), grant) AndAlso grant(1) = form("redirect_uri") Then
                    Codes.Remove(form("code"))
                    Dim refresh = NewKey()
                    RefreshTokens(refresh) = {grant(0), grant(2)}
                    Reply(ctx, 200, IssueToken(grant(0), grant(2), refresh))
                ElseIf form("grant_type") = "refresh_token" AndAlso RefreshTokens.TryGetValue(If(form("refresh_token"), ""), grant) Then
                    Reply(ctx, 200, IssueToken(grant(0), grant(1), Nothing))
                Else
                    Reply(ctx, 400, New JObject From {{"error", "invalid_grant"}})
                End If
            ElseIf (p.EndsWith("/sendMail") OrElse p.EndsWith("/messages/send")) AndAlso req.HttpMethod = "POST" Then
                Dim bearer = If(req.Headers("Authorization"), "")
                Dim sender As String = Nothing
                If Not bearer.StartsWith("Bearer ") OrElse Not AccessTokens.TryGetValue(bearer.Substring(7), sender) Then
                    Reply(ctx, 401, New JObject From {{"error", "invalid_token"}}) : Return
                End If
                ' Graph takes the MIME message base64-encoded as text/plain; Gmail takes it as
                ' base64url in the JSON field "raw".
                Dim mime As Byte()
                If p.EndsWith("/sendMail") Then
                    mime = Convert.FromBase64String(body.Trim())
                Else
                    Dim raw = JObject.Parse(body).Value(Of String)("raw").Replace("-"c, "+"c).Replace("_"c, "/"c)
                    mime = Convert.FromBase64String(raw.PadRight(raw.Length + (4 - raw.Length Mod 4) Mod 4, "="c))
                End If
                Dim id = NewKey()
                File.WriteAllBytes(Path.Combine(MailFolder, $"{DateTime.UtcNow:yyyyMMddHHmmssfff}-{id}.eml"), mime)
                Console.WriteLine($"Message {id} from {sender}, {mime.Length} bytes")
                If p.EndsWith("/sendMail") Then
                    ctx.Response.StatusCode = 202 : ctx.Response.Close()
                Else
                    Reply(ctx, 200, New JObject From {{"id", id}, {"threadId", id}, {"labelIds", New JArray("SENT")}})
                End If
            Else
                Reply(ctx, 404, New JObject From {{"error", "not_found"}})
            End If
        End SyncLock
    End Sub

    Private Function IssueToken(user As String, scope As String, refresh As String) As JObject
        Dim access = NewKey()
        AccessTokens(access) = user
        Dim answer As New JObject From {{"token_type", "Bearer"}, {"access_token", access}, {"expires_in", 3600}, {"scope", scope},
                                        {"id_token", Jwt(New JObject From {{"sub", user}, {"email", user}, {"preferred_username", user}})}}
        If refresh IsNot Nothing Then answer("refresh_token") = refresh
        Return answer
    End Function

    ' An unsigned JWT: the program reads only its claims.
    Private Function Jwt(claims As JObject) As String
        Dim enc = Function(s As String) Convert.ToBase64String(Encoding.UTF8.GetBytes(s)).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
        Return enc("{""alg"":""none""}") & "." & enc(claims.ToString(Newtonsoft.Json.Formatting.None)) & "."
    End Function

    Private Function NewKey() As String
        Return Guid.NewGuid().ToString("N")
    End Function

    Private Sub Reply(ctx As HttpListenerContext, status As Integer, json As JObject)
        Dim bytes = Encoding.UTF8.GetBytes(json.ToString())
        ctx.Response.StatusCode = status
        ctx.Response.ContentType = "application/json"
        ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
        ctx.Response.Close()
    End Sub

End Module
