' Sends authenticated JSON requests to a Shopify-style REST admin API, with a blocking and an
' async form for each of GET, POST, PUT and DELETE. Every call takes the same path: wait out the
' rate limit, build the URL from ApiUri, ApiVersion and the endpoint, attach auth headers, send,
' read the body, log it through RequestLogger, then either throw ShopifyException on an error
' status or deserialize the JSON into T. The blocking forms use HttpWebRequest, where error
' statuses arrive as WebException; the async forms create an HttpClient per call and check
' IsSuccessStatusCode. The pacing timestamp m_dtLastRequest is shared by blocking and async calls,
' and in OAuth2 client-credentials mode AuthData and ApiAccessToken are refreshed lazily on the
' first request and near expiry. The Nav variants also read the Link header into previous and next
' endpoints that can be fed straight back in.
Imports Newtonsoft.Json
Imports System.Threading.Tasks
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.IO
Imports System.Text

Friend Class ShopifyRequestor

    Public Property ApiUri As String
    Public Property ApiVersion As String
    ''' <summary>
    ''' Sent as the user name in basic auth; in OAuth2ClientCredentials mode it and ApiPassword are
    ''' passed to ShopifyAuth to obtain a token.
    ''' </summary>
    Public Property ApiKey As String
    Public Property ApiPassword As String
    ''' <summary>
    ''' Sent as is in ShopifyAccessToken mode; in OAuth2ClientCredentials mode it is overwritten
    ''' with the current cached token on every request.
    ''' </summary>
    Public Property ApiAccessToken As String
    Public Property AuthMethod As AuthorizationMethod = AuthorizationMethod.HttpBasicAuth
    ''' <summary>
    ''' Minimum gap between the starts of two requests on this instance; the default of zero means
    ''' no waiting.
    ''' </summary>
    Public Property ApiRateLimit As TimeSpan
    ''' <summary>
    ''' Cached OAuth2 token; while it is Nothing, the next OAuth2 request authenticates first.
    ''' </summary>
    Public Property AuthData As ShopifyAuthData

    ''' <summary>
    ''' Start time of the last request. It begins at DateTime.MinValue, so the first request never
    ''' waits.
    ''' </summary>
    Private m_dtLastRequest As DateTime

    ''' <summary>
    ''' Holds one page of results plus the endpoints for the neighbouring pages, relative to the
    ''' versioned base; either endpoint is Nothing when the Link header has no such entry.
    ''' </summary>
    Public Class GetResult(Of T)

        Public ReadOnly Property Value As T
        Public ReadOnly Property PrevEndpoint As String
        Public ReadOnly Property NextEndpoint As String

        Public Sub New(tValue As T, strPrevEndpoint As String, strNextEndpoint As String)

            _Value = tValue
            _PrevEndpoint = strPrevEndpoint
            _NextEndpoint = strNextEndpoint

        End Sub

    End Class

    ''' <summary>
    ''' Leaves ApiUri and credentials unset, so they must be assigned before any request; GetApiUrl
    ''' cannot build a Uri from a Nothing ApiUri.
    ''' </summary>
    Public Sub New(strApiVersion As String)

        ApiVersion = strApiVersion

    End Sub

    Public Sub New(strApiUri As String, strApiVersion As String, strApiKey As String, strApiPassword As String)

        ApiUri = strApiUri
        ApiVersion = strApiVersion
        ApiKey = strApiKey
        ApiPassword = strApiPassword
        AuthMethod = AuthorizationMethod.HttpBasicAuth

    End Sub

    Public Sub New(strApiUri As String, strApiVersion As String, strApiAccessToken As String)

        ApiUri = strApiUri
        ApiVersion = strApiVersion
        ApiAccessToken = strApiAccessToken
        AuthMethod = AuthorizationMethod.ShopifyAccessToken

    End Sub

    ''' <summary>
    ''' Lets the caller choose any auth method, including OAuth2ClientCredentials, which no other
    ''' constructor selects.
    ''' </summary>
    Public Sub New(strApiUri As String, strApiVersion As String, strApiKey As String, strApiPassword As String, strApiAccessToken As String, amAuthMethod As AuthorizationMethod)

        ApiUri = strApiUri
        ApiVersion = strApiVersion
        ApiKey = strApiKey
        ApiPassword = strApiPassword
        ApiAccessToken = strApiAccessToken
        AuthMethod = amAuthMethod

    End Sub

    ''' <summary>
    ''' Blocking GET. GetResponse throws WebException for error statuses, so the catch block
    ''' recovers the body and status from ex.Response, logs them and raises ShopifyException
    ''' instead.
    ''' </summary>
    Public Function ProcessGet(Of T)(strEndpoint As String) As T

        ' Sets a process-wide static, so every later ServicePointManager connection in the process
        ' is limited to TLS 1.2.
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

        ' Pacing runs before the request is built, and the timestamp is taken even if the request
        ' later fails.
        DoRateLimit()

        Dim auUri = GetApiUrl(strEndpoint)

        Dim hwrRequest = WebRequest.CreateHttp(auUri)

        SetRequestAuth(hwrRequest)

        hwrRequest.Accept = "application/json"
        hwrRequest.ContentType = "application/json"
        hwrRequest.Method = "GET"

        Dim hwrResponse As HttpWebResponse
        Dim strResponse As String

        Try

            hwrResponse = hwrRequest.GetResponse

        Catch ex As WebException

            ' Without a response there is nothing to log (DNS failure, timeout, refused
            ' connection), so the original exception is rethrown unchanged.
            If ex.Response Is Nothing Then Throw
            strResponse = GetResponseBody(ex.Response)

            RequestLogger.SubmitLog("GET", auUri, Nothing, DirectCast(ex.Response, HttpWebResponse).StatusCode, strResponse)

            Throw New ShopifyException(DirectCast(ex.Response, HttpWebResponse).StatusCode, strResponse)

        End Try

        strResponse = GetResponseBody(hwrResponse)

        RequestLogger.SubmitLog("GET", auUri, Nothing, hwrResponse.StatusCode, strResponse)

        Return JsonConvert.DeserializeObject(Of T)(strResponse, GetJsonSettings)

    End Function

    ''' <summary>
    ''' Same flow as ProcessGet, but the response's Link header is also parsed so the caller can
    ''' pass NextEndpoint back in to page forward until it comes back Nothing.
    ''' </summary>
    Public Function ProcessGetNav(Of T)(strEndpoint As String) As GetResult(Of T)

        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

        DoRateLimit()

        Dim auUri = GetApiUrl(strEndpoint)

        Dim hwrRequest = WebRequest.CreateHttp(auUri)

        SetRequestAuth(hwrRequest)

        hwrRequest.Accept = "application/json"
        hwrRequest.ContentType = "application/json"
        hwrRequest.Method = "GET"

        Dim hwrResponse As HttpWebResponse
        Dim strResponse As String
        Dim strNavLinks As String()

        Try

            hwrResponse = hwrRequest.GetResponse

        Catch ex As WebException

            If ex.Response Is Nothing Then Throw
            strResponse = GetResponseBody(ex.Response)

            RequestLogger.SubmitLog("GET", auUri, Nothing, DirectCast(ex.Response, HttpWebResponse).StatusCode, strResponse)

            Throw New ShopifyException(DirectCast(ex.Response, HttpWebResponse).StatusCode, strResponse)

        End Try

        strResponse = GetResponseBody(hwrResponse)
        ' GetNavLinks always returns a two-element array, so indexes 0 and 1 below always exist.
        strNavLinks = GetNavLinks(hwrResponse)

        RequestLogger.SubmitLog("GET", auUri, Nothing, hwrResponse.StatusCode, strResponse)

        Return New GetResult(Of T)(JsonConvert.DeserializeObject(Of T)(strResponse, GetJsonSettings), strNavLinks(0), strNavLinks(1))

    End Function

    ''' <summary>
    ''' HttpClient does not throw on error statuses, so the body is read and logged first and the
    ''' status is checked afterwards; this way failed calls are logged too.
    ''' </summary>
    Public Async Function ProcessGetAsync(Of T)(strEndpoint As String) As Task(Of T)

        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

        Await DoRateLimitAsync

        Dim auUri = GetApiUrl(strEndpoint)

        Dim hrmResponse As HttpResponseMessage
        Dim strResponse As String

        Using hcClient As New HttpClient

            hcClient.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
            ' Auth goes into DefaultRequestHeaders, which only affects this call because the
            ' client is created per call.
            Await SetRequestAuthAsync(hcClient)

            hrmResponse = Await hcClient.GetAsync(auUri)

        End Using

        strResponse = Await hrmResponse.Content.ReadAsStringAsync
        RequestLogger.SubmitLog("GET", auUri, Nothing, hrmResponse.StatusCode, strResponse)

        If Not hrmResponse.IsSuccessStatusCode Then

            Throw New ShopifyException(hrmResponse.StatusCode, strResponse)

        End If

        Return JsonConvert.DeserializeObject(Of T)(strResponse, GetJsonSettings)

    End Function

    ''' <summary>
    ''' Links are parsed before the status check, but they are only returned on success.
    ''' </summary>
    Public Async Function ProcessGetNavAsync(Of T)(strEndpoint As String) As Task(Of GetResult(Of T))

        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

        Await DoRateLimitAsync

        Dim auUri = GetApiUrl(strEndpoint)

        Dim hrmResponse As HttpResponseMessage
        Dim strResponse As String
        Dim strNavLinks As String()

        Using hcClient As New HttpClient

            hcClient.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
            Await SetRequestAuthAsync(hcClient)

            hrmResponse = Await hcClient.GetAsync(auUri)

        End Using

        strResponse = Await hrmResponse.Content.ReadAsStringAsync
        strNavLinks = GetNavLinks(hrmResponse)

        RequestLogger.SubmitLog("GET", auUri, Nothing, hrmResponse.StatusCode, strResponse)

        If Not hrmResponse.IsSuccessStatusCode Then

            Throw New ShopifyException(hrmResponse.StatusCode, strResponse)

        End If

        Return New GetResult(Of T)(JsonConvert.DeserializeObject(Of T)(strResponse, GetJsonSettings), strNavLinks(0), strNavLinks(1))

    End Function

    ''' <summary>
    ''' The body is serialized with the same settings used for responses, so null properties are
    ''' left out of the request; the serialized text is also what gets logged.
    ''' </summary>
    Public Function ProcessPost(Of T)(strEndpoint As String, objBody As Object) As T

        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

        DoRateLimit()

        Dim auUri = GetApiUrl(strEndpoint)
        Dim strBody = JsonConvert.SerializeObject(objBody, GetJsonSettings)

        Dim hwrRequest = WebRequest.CreateHttp(auUri)

        SetRequestAuth(hwrRequest)

        hwrRequest.Accept = "application/json"
        hwrRequest.ContentType = "application/json"
        hwrRequest.Method = "POST"

        ' Must come after Method and the headers are set, because once the request stream has been
        ' opened the headers can no longer be changed.
        SetRequestBody(hwrRequest, strBody)

        Dim hwrResponse As HttpWebResponse
        Dim strResponse As String

        Try

            hwrResponse = hwrRequest.GetResponse

        Catch ex As WebException

            If ex.Response Is Nothing Then Throw
            strResponse = GetResponseBody(ex.Response)

            RequestLogger.SubmitLog("POST", auUri, strBody, DirectCast(ex.Response, HttpWebResponse).StatusCode, strResponse)

            Throw New ShopifyException(DirectCast(ex.Response, HttpWebResponse).StatusCode, strResponse)

        End Try

        strResponse = GetResponseBody(hwrResponse)

        RequestLogger.SubmitLog("POST", auUri, strBody, hwrResponse.StatusCode, strResponse)

        Return JsonConvert.DeserializeObject(Of T)(strResponse, GetJsonSettings)

    End Function

    Public Async Function ProcessPostAsync(Of T)(strEndpoint As String, objBody As Object) As Task(Of T)

        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

        Await DoRateLimitAsync

        Dim auUri = GetApiUrl(strEndpoint)
        Dim strBody = JsonConvert.SerializeObject(objBody, GetJsonSettings)
        ' StringContent sets the Content-Type header to application/json with a UTF-8 charset,
        ' which matches the encoding given here.
        Dim hcContent = New StringContent(strBody, Encoding.UTF8, "application/json")

        Dim hrmResponse As HttpResponseMessage
        Dim strResponse As String

        Using hcClient As New HttpClient

            hcClient.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
            Await SetRequestAuthAsync(hcClient)

            hrmResponse = Await hcClient.PostAsync(auUri, hcContent)

        End Using

        strResponse = Await hrmResponse.Content.ReadAsStringAsync

        RequestLogger.SubmitLog("POST", auUri, strBody, hrmResponse.StatusCode, strResponse)

        If Not hrmResponse.IsSuccessStatusCode Then

            Throw New ShopifyException(hrmResponse.StatusCode, strResponse)

        End If

        Return JsonConvert.DeserializeObject(Of T)(strResponse, GetJsonSettings)

    End Function

    ''' <summary>
    ''' Same flow as ProcessPost, with the PUT method.
    ''' </summary>
    Public Function ProcessPut(Of T)(strEndpoint As String, objBody As Object) As T

        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

        DoRateLimit()

        Dim auUri = GetApiUrl(strEndpoint)
        Dim strBody = JsonConvert.SerializeObject(objBody, GetJsonSettings)

        Dim hwrRequest = WebRequest.CreateHttp(auUri)

        SetRequestAuth(hwrRequest)

        hwrRequest.Accept = "application/json"
        hwrRequest.ContentType = "application/json"
        hwrRequest.Method = "PUT"

        SetRequestBody(hwrRequest, strBody)

        Dim hwrResponse As HttpWebResponse
        Dim strResponse As String

        Try

            hwrResponse = hwrRequest.GetResponse

        Catch ex As WebException

            If ex.Response Is Nothing Then Throw
            strResponse = GetResponseBody(ex.Response)

            RequestLogger.SubmitLog("PUT", auUri, strBody, DirectCast(ex.Response, HttpWebResponse).StatusCode, strResponse)

            Throw New ShopifyException(DirectCast(ex.Response, HttpWebResponse).StatusCode, strResponse)

        End Try

        strResponse = GetResponseBody(hwrResponse)

        RequestLogger.SubmitLog("PUT", auUri, strBody, hwrResponse.StatusCode, strResponse)

        Return JsonConvert.DeserializeObject(Of T)(strResponse, GetJsonSettings)

    End Function

    ''' <summary>
    ''' Same flow as ProcessPostAsync, using PutAsync.
    ''' </summary>
    Public Async Function ProcessPutAsync(Of T)(strEndpoint As String, objBody As Object) As Task(Of T)

        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

        Await DoRateLimitAsync

        Dim auUri = GetApiUrl(strEndpoint)
        Dim strBody = JsonConvert.SerializeObject(objBody, GetJsonSettings)
        Dim hcContent = New StringContent(strBody, Encoding.UTF8, "application/json")

        Dim hrmResponse As HttpResponseMessage
        Dim strResponse As String

        Using hcClient As New HttpClient

            hcClient.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
            Await SetRequestAuthAsync(hcClient)

            hrmResponse = Await hcClient.PutAsync(auUri, hcContent)

        End Using

        strResponse = Await hrmResponse.Content.ReadAsStringAsync

        RequestLogger.SubmitLog("PUT", auUri, strBody, hrmResponse.StatusCode, strResponse)

        If Not hrmResponse.IsSuccessStatusCode Then

            Throw New ShopifyException(hrmResponse.StatusCode, strResponse)

        End If

        Return JsonConvert.DeserializeObject(Of T)(strResponse, GetJsonSettings)

    End Function

    ''' <summary>
    ''' Blocking DELETE; the response body is read only so it can be logged, and nothing is
    ''' returned.
    ''' </summary>
    Public Sub ProcessDelete(strEndpoint As String)

        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

        DoRateLimit()

        Dim auUri = GetApiUrl(strEndpoint)

        Dim hwrRequest = WebRequest.CreateHttp(auUri)

        SetRequestAuth(hwrRequest)

        hwrRequest.Accept = "application/json"
        hwrRequest.ContentType = "application/json"
        hwrRequest.Method = "DELETE"
        ' Timeout is in milliseconds; only DELETE sets it. When it expires, the WebException
        ' carries no Response and is rethrown.
        hwrRequest.Timeout = 15000

        Dim hwrResponse As HttpWebResponse
        Dim strResponse As String

        Try

            hwrResponse = hwrRequest.GetResponse

        Catch ex As WebException

            If ex.Response IsNot Nothing Then

                strResponse = GetResponseBody(ex.Response)

                RequestLogger.SubmitLog("DELETE", auUri, Nothing, DirectCast(ex.Response, HttpWebResponse).StatusCode, strResponse)

                Throw New ShopifyException(DirectCast(ex.Response, HttpWebResponse).StatusCode, strResponse)

            Else

                Throw

            End If

        End Try

        strResponse = GetResponseBody(hwrResponse)

        RequestLogger.SubmitLog("DELETE", auUri, Nothing, hwrResponse.StatusCode, strResponse)

    End Sub

    ''' <summary>
    ''' Async DELETE; a success status completes the task, and any other status throws
    ''' ShopifyException after logging.
    ''' </summary>
    Public Async Function ProcessDeleteAsync(strEndpoint As String) As Task

        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

        Await DoRateLimitAsync

        Dim auUri = GetApiUrl(strEndpoint)

        Dim hrmResponse As HttpResponseMessage
        Dim strResponse As String

        Using hcClient As New HttpClient

            hcClient.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
            Await SetRequestAuthAsync(hcClient)

            hrmResponse = Await hcClient.DeleteAsync(auUri)

        End Using

        strResponse = Await hrmResponse.Content.ReadAsStringAsync

        RequestLogger.SubmitLog("DELETE", auUri, Nothing, hrmResponse.StatusCode, strResponse)

        If Not hrmResponse.IsSuccessStatusCode Then

            Throw New ShopifyException(hrmResponse.StatusCode, strResponse)

        End If

    End Function

    ''' <summary>
    ''' Blocks until ApiRateLimit has passed since m_dtLastRequest. Example: with a 500 ms limit and
    ''' the last request 200 ms ago, it sleeps 310 ms, rechecks (about 510 ms ≥ 500), exits and
    ''' stamps now. The loop recheck also covers the stamp moving while this call waited.
    ''' </summary>
    Private Sub DoRateLimit()

        Dim tsSinceLast = DateTime.UtcNow - m_dtLastRequest

        While tsSinceLast < ApiRateLimit

            ' The extra 10 ms makes sure that after waking the elapsed time is past the limit
            ' despite CInt rounding and timer resolution, so the loop usually runs once.
            Threading.Thread.Sleep(CInt(ApiRateLimit.TotalMilliseconds - tsSinceLast.TotalMilliseconds) + 10)

            tsSinceLast = DateTime.UtcNow - m_dtLastRequest

        End While

        ' Stamped when the request is allowed to start, so the limit is measured from start to
        ' start, not from the end of the last response.
        m_dtLastRequest = DateTime.UtcNow

    End Sub

    ''' <summary>
    ''' Async counterpart of DoRateLimit, using Task.Delay instead of blocking the thread; it shares
    ''' m_dtLastRequest, so blocking and async calls pace against each other.
    ''' </summary>
    Private Async Function DoRateLimitAsync() As Task

        Dim tsSinceLast = DateTime.UtcNow - m_dtLastRequest

        While tsSinceLast < ApiRateLimit

            Await Task.Delay(CInt(ApiRateLimit.TotalMilliseconds - tsSinceLast.TotalMilliseconds) + 10)

            tsSinceLast = DateTime.UtcNow - m_dtLastRequest

        End While

        m_dtLastRequest = DateTime.UtcNow

    End Function

    ''' <summary>
    ''' Adds the auth header for the chosen AuthMethod to a single HttpWebRequest.
    ''' </summary>
    Private Sub SetRequestAuth(hwrRequest As HttpWebRequest)

        Select Case AuthMethod

            Case AuthorizationMethod.HttpBasicAuth

                ' Encoding.ASCII turns non-ASCII characters in the key or password into '?' before
                ' Base64.
                hwrRequest.Headers.Add(HttpRequestHeader.Authorization, "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(ApiKey & ":" & ApiPassword)))

            Case AuthorizationMethod.ShopifyAccessToken

                hwrRequest.Headers.Add("X-Shopify-Access-Token", ApiAccessToken)

            Case AuthorizationMethod.OAuth2ClientCredentials

                ' AndAlso binds tighter than OrElse, so this means no token, or a token whose
                ' expiry is known and falls within 5 minutes. Example: a token expiring at 12:00
                ' is refreshed by a request at 11:56. A token without ExpiresAtUTC is never
                ' refreshed.
                If AuthData Is Nothing OrElse AuthData.ExpiresAtUTC.HasValue AndAlso AuthData.ExpiresAtUTC.Value.AddMinutes(-5) < DateTime.UtcNow Then

                    AuthData = Authenticate()

                End If

                ' Mirrors the current token into ApiAccessToken so callers reading the property
                ' see the token in use.
                ApiAccessToken = AuthData.AccessToken
                hwrRequest.Headers.Add("X-Shopify-Access-Token", AuthData.AccessToken)

            Case Else

                ' Reached for any AuthorizationMethod value other than the three handled above.
                Throw New ArgumentException("Invalid authorization method")

        End Select

    End Sub

    ''' <summary>
    ''' Same rules as SetRequestAuth, but it writes to the client's DefaultRequestHeaders and awaits
    ''' the token request.
    ''' </summary>
    Private Async Function SetRequestAuthAsync(hcClient As HttpClient) As Task

        Select Case AuthMethod

            Case AuthorizationMethod.HttpBasicAuth

                hcClient.DefaultRequestHeaders.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(ApiKey & ":" & ApiPassword)))

            Case AuthorizationMethod.ShopifyAccessToken

                hcClient.DefaultRequestHeaders.Add("X-Shopify-Access-Token", ApiAccessToken)

            Case AuthorizationMethod.OAuth2ClientCredentials

                If AuthData Is Nothing OrElse AuthData.ExpiresAtUTC.HasValue AndAlso AuthData.ExpiresAtUTC.Value.AddMinutes(-5) < DateTime.UtcNow Then

                    AuthData = Await AuthenticateAsync()

                End If

                ApiAccessToken = AuthData.AccessToken
                hcClient.DefaultRequestHeaders.Add("X-Shopify-Access-Token", AuthData.AccessToken)

            Case Else

                Throw New ArgumentException("Invalid authorization method")

        End Select

    End Function


    Private Function GetApiUrl(strEndpoint As String) As Uri

        Return New Uri(New Uri(ApiUri), ApiVersion & "/" & strEndpoint)

    End Function

    ''' <summary>
    ''' Reads the whole response stream into memory first, then decodes it; the stream is disposed
    ''' inside.
    ''' </summary>
    Private Shared Function GetResponseBody(hwrResponse As HttpWebResponse) As String

        Dim btReponse As Byte()

        Using msResponse As New MemoryStream

            Using sResponse = hwrResponse.GetResponseStream

                sResponse.CopyTo(msResponse)

            End Using

            btReponse = msResponse.ToArray

        End Using

        ' Chooses the decoder from the Content-Encoding header; only "ascii" changes anything, and
        ' every other value, including an empty one, decodes as UTF-8.
        Select Case hwrResponse.ContentEncoding.ToLower

            Case "utf-8" : Return Encoding.UTF8.GetString(btReponse)
            Case "ascii" : Return Encoding.ASCII.GetString(btReponse)
            Case Else : Return Encoding.UTF8.GetString(btReponse)

        End Select

    End Function

    ''' <summary>
    ''' Parses a Link header such as &lt;base/v1/orders.json?page_info=x&gt;; rel="next", first
    ''' splitting on commas and then each entry at its first semicolon. The URL is stripped of
    ''' spaces and angle brackets, and the versioned base prefix is cut off, giving
    ''' orders.json?page_info=x for use with GetApiUrl.
    ''' </summary>
    Private Function GetNavLinks(hwrResponse As HttpWebResponse) As String()

        Dim strPrev As String = Nothing, strNext As String = Nothing
        Dim strLink = hwrResponse.Headers.Get("Link")
        ' Built the same way as GetApiUrl, so the Substring length matches the prefix of links
        ' that Shopify returns under the same base.
        Dim strApiUri = New Uri(New Uri(ApiUri), ApiVersion & "/").AbsoluteUri

        If Not String.IsNullOrEmpty(strLink) Then

            For Each strPart In strLink.Split(",")

                Dim strVals = strPart.Split(New Char() {";"c}, 2)

                ' Entries with no semicolon have no rel part and are skipped.
                If strVals.Length < 2 Then Continue For

                ' previous is matched with or without quotes; next is matched only in its quoted
                ' form. A later entry with the same rel overwrites an earlier one.
                If strVals(1).Trim = "rel=previous" OrElse
                    strVals(1).Trim = "rel=""previous""" Then

                    strPrev = strVals(0).Trim(" "c, "<"c, ">"c).Substring(strApiUri.Length)

                ElseIf strVals(1).Trim = "rel=""next""" Then

                    strNext = strVals(0).Trim(" "c, "<"c, ">"c).Substring(strApiUri.Length)

                End If

            Next

        End If

        Return New String() {strPrev, strNext}

    End Function

    ''' <summary>
    ''' HttpResponseMessage counterpart; the Link header can arrive as several values, and each
    ''' value is split and matched the same way.
    ''' </summary>
    Private Function GetNavLinks(hrmResponse As HttpResponseMessage) As String()

        Dim strPrev As String = Nothing, strNext As String = Nothing
        Dim strApiUri = New Uri(New Uri(ApiUri), ApiVersion & "/").AbsoluteUri
        Dim lstLinks As IEnumerable(Of String) = Nothing

        If hrmResponse.Headers.TryGetValues("Link", lstLinks) Then

            For Each strHeader In lstLinks

                For Each strLink In strHeader.Split(",")

                    Dim strVals = strLink.Split(New Char() {";"c}, 2)
                    If strVals.Length < 2 Then Continue For

                    If strVals(1).Trim = "rel=previous" OrElse
                        strVals(1).Trim = "rel=""previous""" Then

                        strPrev = strVals(0).Trim(" "c, "<"c, ">"c).Substring(strApiUri.Length)

                    ElseIf strVals(1).Trim = "rel=""next""" Then

                        strNext = strVals(0).Trim(" "c, "<"c, ">"c).Substring(strApiUri.Length)

                    End If

                Next

            Next

        End If

        Return New String() {strPrev, strNext}

    End Function

    ''' <summary>
    ''' Writes the UTF-8 bytes of the body to the request stream and closes it; this has to happen
    ''' before GetResponse is called.
    ''' </summary>
    Private Shared Sub SetRequestBody(hwrRequest As HttpWebRequest, strContent As String)

        Dim bys = Encoding.UTF8.GetBytes(strContent)

        Using sRequest = hwrRequest.GetRequestStream

            sRequest.Write(bys, 0, bys.Length)

        End Using

    End Sub

    ''' <summary>
    ''' Returns fresh settings on each call. Null members are dropped when serializing and ignored
    ''' when deserializing, while default values such as 0 or false are still written.
    ''' </summary>
    Private Shared Function GetJsonSettings() As JsonSerializerSettings

        Return New JsonSerializerSettings With {
            .DefaultValueHandling = DefaultValueHandling.Include,
            .NullValueHandling = NullValueHandling.Ignore
        }

    End Function

    Private Function Authenticate() As ShopifyAuthData

        Dim strDomain = System.Text.RegularExpressions.Regex.Match(ApiUri, "^https?:\/\/([^\.]+)\.myshopify.com\/").Groups(1).Value

        Return ShopifyAuth.RequestAccessTokenClientCreds(strDomain, ApiKey, ApiPassword)

    End Function

    ''' <summary>
    ''' Async counterpart of Authenticate, using the same subdomain extraction.
    ''' </summary>
    Private Async Function AuthenticateAsync() As Task(Of ShopifyAuthData)

        Dim strDomain = System.Text.RegularExpressions.Regex.Match(ApiUri, "^https?:\/\/([^\.]+)\.myshopify.com\/").Groups(1).Value

        Return Await ShopifyAuth.RequestAccessTokenClientCredsAsync(strDomain, ApiKey, ApiPassword)

    End Function

End Class
