' Sends JSON requests to a versioned REST API and turns the replies into typed objects, in both
' blocking (HttpWebRequest) and async (HttpClient) forms. Every public call follows the same path:
' it forces TLS 1.2, waits out the rate limit, builds the URL from ApiUri, ApiVersion and the
' endpoint, adds one of two auth headers, sends the request, then passes the response to
' RequestLogger.SubmitLog and deserializes the body with shared Json.NET settings. An HTTP error
' status becomes a ShopifyException that carries the status code and body. The two GetNav variants
' also read the Link header into previous and next endpoints, which can be passed back in to fetch
' further pages.
Imports System.IO
Imports System.Net
Imports Newtonsoft.Json

Class Requestor
    ''' <summary>
    ''' Base address that GetApiUrl and GetNavLinks resolve the version and endpoint against; it
    ''' must be set before any request is made.
    ''' </summary>
    Private _ApiUri As String
    Public Property ApiUri As String
        Get
            Return _ApiUri
        End Get
        Set(value As String)
            _ApiUri = value
        End Set
    End Property

    Private _ApiVersion As String
    Public Property ApiVersion As String
        Get
            Return _ApiVersion
        End Get
        Set(value As String)
            _ApiVersion = value
        End Set
    End Property

    Private _ApiKey As String
    Public Property ApiKey As String
        Get
            Return _ApiKey
        End Get
        Set(value As String)
            _ApiKey = value
        End Set
    End Property

    Private _ApiPassword As String
    Public Property ApiPassword As String
        Get
            Return _ApiPassword
        End Get
        Set(value As String)
            _ApiPassword = value
        End Set
    End Property

    Private _ApiAccessToken As String
    Public Property ApiAccessToken As String
        Get
            Return _ApiAccessToken
        End Get
        Set(value As String)
            _ApiAccessToken = value
        End Set
    End Property

    ''' <summary>
    ''' Chooses which header SetRequestAuth writes: Basic credentials from ApiKey and ApiPassword,
    ''' or the token header from ApiAccessToken.
    ''' </summary>
    Private _AuthMethod As AuthorizationMethod
    Public Property AuthMethod As AuthorizationMethod
        Get
            Return _AuthMethod
        End Get
        Set(value As AuthorizationMethod)
            _AuthMethod = value
        End Set
    End Property

    ''' <summary>
    ''' Minimum gap between the starts of two requests on this instance. The default of zero means
    ''' DoRateLimit never waits.
    ''' </summary>
    Private _ApiRateLimit As TimeSpan
    Public Property ApiRateLimit As TimeSpan
        Get
            Return _ApiRateLimit
        End Get
        Set(value As TimeSpan)
            _ApiRateLimit = value
        End Set
    End Property

    ''' <summary>
    ''' Sets only the version and Basic auth, so ApiUri and the credentials must be assigned through
    ''' the properties before a request.
    ''' </summary>
    Sub New(ByVal strApiVersion As String)
        Me.AuthMethod = AuthorizationMethod.HttpBasicAuth
        Me.ApiVersion = strApiVersion
    End Sub

    ''' <summary>
    ''' Basic-auth setup; the key and password are joined into the Authorization header on every
    ''' request.
    ''' </summary>
    Sub New(ByVal strApiUri As String, ByVal strApiVersion As String, ByVal strApiKey As String, ByVal strApiPassword As String)
        Me.AuthMethod = AuthorizationMethod.HttpBasicAuth
        Me.ApiUri = strApiUri
        Me.ApiVersion = strApiVersion
        Me.ApiKey = strApiKey
        Me.ApiPassword = strApiPassword
        Me.AuthMethod = AuthorizationMethod.HttpBasicAuth
    End Sub

    ''' <summary>
    ''' Token setup; the final assignment switches AuthMethod so the token header is sent instead of
    ''' Basic credentials.
    ''' </summary>
    Sub New(ByVal strApiUri As String, ByVal strApiVersion As String, ByVal strApiAccessToken As String)
        Me.AuthMethod = AuthorizationMethod.HttpBasicAuth
        Me.ApiUri = strApiUri
        Me.ApiVersion = strApiVersion
        Me.ApiAccessToken = strApiAccessToken
        Me.AuthMethod = AuthorizationMethod.ShopifyAccessToken
    End Sub

    ''' <summary>
    ''' Stores every credential, so the caller can switch AuthMethod later without rebuilding the
    ''' object.
    ''' </summary>
    Sub New(ByVal strApiUri As String, ByVal strApiVersion As String, ByVal strApiKey As String, ByVal strApiPassword As String, ByVal strApiAccessToken As String, ByVal amAuthMethod As AuthorizationMethod)
        Me.AuthMethod = AuthorizationMethod.HttpBasicAuth
        Me.ApiUri = strApiUri
        Me.ApiVersion = strApiVersion
        Me.ApiKey = strApiKey
        Me.ApiPassword = strApiPassword
        Me.ApiAccessToken = strApiAccessToken
        Me.AuthMethod = amAuthMethod
    End Sub

    ''' <summary>
    ''' Blocking GET that deserializes the body into T. An HTTP error status is logged and thrown as
    ''' ShopifyException; a failure with no response, such as a timeout, is rethrown unchanged.
    ''' </summary>
    Public Function ProcessGet(Of T)(ByVal strEndpoint As String) As T
        ' SecurityProtocol is process-wide, so this assignment affects every connection the
        ' process makes.
        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
        ' Runs before the request is built so that the timestamp DoRateLimit records marks when
        ' this call started.
        Me.DoRateLimit()

        Dim uUrl As Uri = GetApiUrl(strEndpoint)
        Dim hwrRequest As HttpWebRequest = WebRequest.CreateHttp(uUrl)
        SetRequestAuth(hwrRequest)
        hwrRequest.Accept = "application/json"
        hwrRequest.ContentType = "application/json"
        hwrRequest.Method = "GET"

        Dim strResponse As String
        Dim hwrResponse As HttpWebResponse

        ' HttpWebRequest throws WebException on 4xx and 5xx statuses, so error bodies are only
        ' reachable through ex.Response.
        Try
            hwrResponse = hwrRequest.GetResponse()
        Catch ex As WebException
            ' A missing response means the server was never reached, so there is no status or body
            ' to log; a bare Throw keeps the original stack trace.
            If ex.Response Is Nothing Then
                Throw
            Else
                strResponse = GetResponseBody(ex.Response)
                RequestLogger.SubmitLog("GET", uUrl, Nothing, CType(ex.Response, HttpWebResponse).StatusCode, strResponse)
                Throw New ShopifyException(CType(ex.Response, HttpWebResponse).StatusCode, strResponse)
            End If
        End Try

        ' Successful responses are logged too, so the log holds every request that reached the
        ' server.
        strResponse = GetResponseBody(hwrResponse)
        RequestLogger.SubmitLog("GET", uUrl, Nothing, hwrResponse.StatusCode, strResponse)

        Return JsonConvert.DeserializeObject(Of T)(strResponse, GetJsonSettings)
    End Function

    ''' <summary>
    ''' Immutable result of a paged GET. PrevEndpoint and NextEndpoint stay Nothing when the Link
    ''' header has no matching rel.
    ''' </summary>
    Public Class GetResult(Of T)
        Public ReadOnly Property Value As T
        Public ReadOnly Property PrevEndpoint As String
        Public ReadOnly Property NextEndpoint As String

        Public Sub New(ByVal tValue As T, ByVal strPrevEndpoint As String, ByVal strNextEndpoint As String)
            Me.Value = tValue
            Me.PrevEndpoint = strPrevEndpoint
            Me.NextEndpoint = strNextEndpoint
        End Sub
    End Class

    ''' <summary>
    ''' Same as ProcessGet, except it also reads the Link header so callers can walk pages by
    ''' passing NextEndpoint back in as strEndpoint.
    ''' </summary>
    Public Function ProcessGetNav(Of T)(ByVal strEndpoint As String) As GetResult(Of T)
        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
        Me.DoRateLimit()

        Dim uUrl As Uri = GetApiUrl(strEndpoint)
        Dim hwrRequest As HttpWebRequest = WebRequest.CreateHttp(uUrl)
        SetRequestAuth(hwrRequest)
        hwrRequest.Accept = "application/json"
        hwrRequest.ContentType = "application/json"
        hwrRequest.Method = "GET"

        Dim strResponse As String
        Dim hwrResponse As HttpWebResponse

        Try
            hwrResponse = hwrRequest.GetResponse()
        Catch ex As WebException
            If ex.Response Is Nothing Then
                Throw
            Else
                strResponse = GetResponseBody(ex.Response)
                RequestLogger.SubmitLog("GET", uUrl, Nothing, CType(ex.Response, HttpWebResponse).StatusCode, strResponse)
                Throw New ShopifyException(CType(ex.Response, HttpWebResponse).StatusCode, strResponse)
            End If
        End Try

        strResponse = GetResponseBody(hwrResponse)
        ' The headers stay readable after GetResponseBody has consumed the body stream.
        Dim arrLinks() As String = GetNavLinks(hwrResponse)

        RequestLogger.SubmitLog("GET", uUrl, Nothing, hwrResponse.StatusCode, strResponse)

        ' Index 0 holds the previous link and index 1 the next link, following GetNavLinks.
        Return New GetResult(Of T)(JsonConvert.DeserializeObject(Of T)(strResponse, GetJsonSettings), arrLinks(0), arrLinks(1))
    End Function

    ''' <summary>
    ''' Serializes objBody to JSON, sends it as the POST body, and deserializes the reply into T;
    ''' its error handling matches ProcessGet.
    ''' </summary>
    Public Function ProcessPost(Of T)(ByVal strEndpoint As String, ByVal objBody As Object) As T
        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
        Me.DoRateLimit()

        Dim uUrl As Uri = GetApiUrl(strEndpoint)
        ' Because of GetJsonSettings, null properties are left out of the body and defaults such
        ' as 0 or False are still sent.
        Dim strBody As String = JsonConvert.SerializeObject(objBody, GetJsonSettings)
        Dim hwrRequest As HttpWebRequest = WebRequest.CreateHttp(uUrl)
        SetRequestAuth(hwrRequest)
        hwrRequest.Accept = "application/json"
        hwrRequest.ContentType = "application/json"
        hwrRequest.Method = "POST"
        ' The body must be written after Method is set and before GetResponse, because
        ' HttpWebRequest will not give a request stream once the request has been sent.
        SetRequestBody(hwrRequest, strBody)

        Dim strResponse As String
        Dim hwrResponse As HttpWebResponse
        Try
            hwrResponse = hwrRequest.GetResponse()
        Catch ex As WebException
            If ex.Response Is Nothing Then
                Throw
            End If
            strResponse = GetResponseBody(ex.Response)
            RequestLogger.SubmitLog("POST", uUrl, strBody, CType(ex.Response, HttpWebResponse).StatusCode, strResponse)
            Throw New ShopifyException(CType(ex.Response, HttpWebResponse).StatusCode, strResponse)
        End Try
        strResponse = GetResponseBody(hwrResponse)

        RequestLogger.SubmitLog("POST", uUrl, strBody, hwrResponse.StatusCode, strResponse)

        Return JsonConvert.DeserializeObject(Of T)(strResponse, GetJsonSettings)
    End Function

    ''' <summary>
    ''' Same as ProcessPost, but with the PUT verb.
    ''' </summary>
    Public Function ProcessPut(Of T)(ByVal strEndpoint As String, ByVal objBody As Object) As T
        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
        Me.DoRateLimit()

        Dim uUrl As Uri = GetApiUrl(strEndpoint)
        Dim strBody As String = JsonConvert.SerializeObject(objBody, GetJsonSettings)
        Dim hwrRequest As HttpWebRequest = WebRequest.CreateHttp(uUrl)
        SetRequestAuth(hwrRequest)
        hwrRequest.Accept = "application/json"
        hwrRequest.ContentType = "application/json"
        hwrRequest.Method = "PUT"
        SetRequestBody(hwrRequest, strBody)

        Dim strResponse As String
        Dim hwrResponse As HttpWebResponse
        Try
            hwrResponse = hwrRequest.GetResponse()
        Catch ex As WebException
            If ex.Response Is Nothing Then
                Throw
            End If
            strResponse = GetResponseBody(ex.Response)
            RequestLogger.SubmitLog("PUT", uUrl, strBody, CType(ex.Response, HttpWebResponse).StatusCode, strResponse)
            Throw New ShopifyException(CType(ex.Response, HttpWebResponse).StatusCode, strResponse)
        End Try
        strResponse = GetResponseBody(hwrResponse)

        RequestLogger.SubmitLog("PUT", uUrl, strBody, hwrResponse.StatusCode, strResponse)

        Return JsonConvert.DeserializeObject(Of T)(strResponse, GetJsonSettings)
    End Function

    ''' <summary>
    ''' Sends a DELETE and discards the reply body after logging it; errors are handled as in
    ''' ProcessGet.
    ''' </summary>
    Public Sub ProcessDelete(ByVal strEndpoint As String)
        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
        Me.DoRateLimit()

        Dim uUrl As Uri = GetApiUrl(strEndpoint)
        Dim hwrRequest As HttpWebRequest = WebRequest.CreateHttp(uUrl)
        SetRequestAuth(hwrRequest)
        hwrRequest.Accept = "application/json"
        hwrRequest.ContentType = "application/json"
        hwrRequest.Method = "DELETE"
        ' Overrides the HttpWebRequest default of 100 seconds with 15 seconds, but only for
        ' deletes.
        hwrRequest.Timeout = 15000

        Dim strResponse As String
        Dim hwrResponse As HttpWebResponse

        Try
            hwrResponse = hwrRequest.GetResponse()
        Catch ex As WebException
            If Not ex.Response Is Nothing Then
                strResponse = GetResponseBody(ex.Response)
                RequestLogger.SubmitLog("DELETE", uUrl, Nothing, CType(ex.Response, HttpWebResponse).StatusCode, strResponse)
                Throw New ShopifyException(CType(ex.Response, HttpWebResponse).StatusCode, strResponse)
            Else
                Throw
            End If
        End Try
        strResponse = GetResponseBody(hwrResponse)
        RequestLogger.SubmitLog("DELETE", uUrl, Nothing, hwrResponse.StatusCode, strResponse)
    End Sub

    ''' <summary>
    ''' Blocks the calling thread until ApiRateLimit has passed since the last request, then stamps
    ''' the current time.
    ''' </summary>
    Private Sub DoRateLimit()
        ' m_dtLastRequest starts at DateTime.MinValue, so the first call sees a huge gap and does
        ' not wait.
        Dim tsRequestTime As TimeSpan = DateTime.UtcNow - Me.m_dtLastRequest
        While tsRequestTime < Me.ApiRateLimit
            ' Sleeps for the remaining time plus 10 ms. With a 500 ms limit and a last request 200
            ' ms ago, it sleeps 500 − 200 + 10 = 310 ms; the loop then measures about 510 ms and
            ' exits.
            System.Threading.Thread.Sleep(CInt(ApiRateLimit.TotalMilliseconds - tsRequestTime.TotalMilliseconds) + 10)
            tsRequestTime = DateTime.UtcNow - Me.m_dtLastRequest
        End While
        ' Stamped after the wait, so the next call measures from when this request was allowed to
        ' start.
        Me.m_dtLastRequest = DateTime.UtcNow
    End Sub

    ''' <summary>
    ''' Adds the auth header to one HttpWebRequest, according to AuthMethod.
    ''' </summary>
    Private Sub SetRequestAuth(ByVal hwrRequest As HttpWebRequest)
        Select Case Me.AuthMethod
            Case AuthorizationMethod.HttpBasicAuth
                ' The key and password are joined with a colon, ASCII-encoded and Base64-encoded;
                ' key "k" and password "p" give "k:p", which becomes "Basic azpw".
                hwrRequest.Headers.Add(HttpRequestHeader.Authorization, "Basic " & Convert.ToBase64String(Text.Encoding.ASCII.GetBytes(ApiKey & ":" & ApiPassword)))
            Case AuthorizationMethod.ShopifyAccessToken
                hwrRequest.Headers.Add("X-Shopify-Access-Token", ApiAccessToken)
            ' Reached only if AuthMethod holds a value that neither case names.
            Case Else
                Throw New ArgumentException("Invalid authorization method")
        End Select
    End Sub

    ''' <summary>
    ''' HttpClient variant. It writes to DefaultRequestHeaders, so the header applies to every
    ''' request sent through that client; each async method creates a new client, so headers do not
    ''' build up.
    ''' </summary>
    Private Sub SetRequestAuth(ByVal hcClient As System.Net.Http.HttpClient)
        Select Case Me.AuthMethod
            Case AuthorizationMethod.HttpBasicAuth
                hcClient.DefaultRequestHeaders.Add("Authorization", "Basic " & Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(Me.ApiKey & ":" & Me.ApiPassword)))
            Case AuthorizationMethod.ShopifyAccessToken
                hcClient.DefaultRequestHeaders.Add("X-Shopify-Access-Token", Me.ApiAccessToken)
            Case Else
                Throw New ArgumentException("Invalid authorization method")
        End Select
    End Sub

    ''' <summary>
    ''' Resolves the version and endpoint against ApiUri using standard relative-URI rules. If
    ''' ApiUri ends in a slash, the version is appended after it; if it does not, the last path
    ''' segment of ApiUri is replaced.
    ''' </summary>
    Private Function GetApiUrl(ByVal strEndpoint As String) As Uri
        Return New Uri(New Uri(Me.ApiUri), Me.ApiVersion + "/" + strEndpoint)
    End Function

    ''' <summary>
    ''' Reads the whole response stream into memory, then decodes it. It is used for both success
    ''' and error responses.
    ''' </summary>
    Private Shared Function GetResponseBody(ByVal hwrResponse As HttpWebResponse) As String
        Dim bytResp As Byte()

        ' Copying into a MemoryStream lets the network stream be closed before decoding, and it
        ' works whether or not a content length was sent.
        Using msData As New MemoryStream
            Using resource As Stream = hwrResponse.GetResponseStream
                resource.CopyTo(msData)
            End Using

            bytResp = msData.ToArray()
        End Using

        Dim strResp As String
        ' Only "utf-8" and "ascii" are recognized. Any other value, including an empty
        ' Content-Encoding, is decoded as UTF-8.
        Select Case hwrResponse.ContentEncoding.ToLower()
            Case "utf-8"
                strResp = Text.Encoding.UTF8.GetString(bytResp)
            Case "ascii"
                strResp = Text.Encoding.ASCII.GetString(bytResp)
            Case Else
                strResp = Text.Encoding.UTF8.GetString(bytResp)
        End Select

        Return strResp
    End Function

    ''' <summary>
    ''' Parses the Link header into two endpoints relative to ApiUri plus version, in the same form
    ''' that ProcessGetNav accepts. Index 0 is the previous link and index 1 the next link; either
    ''' is Nothing when it is missing.
    ''' </summary>
    Private Function GetNavLinks(ByVal hwrResponse As HttpWebResponse) As String()
        Dim arrResults As String() = New String(1) {}
        Dim strLinks As String = hwrResponse.Headers.Get("Link")

        ' This is the same prefix GetApiUrl prepends. Its length is cut from each link URL so that
        ' only the endpoint part remains.
        Dim strBaseUri As String = New Uri(New Uri(ApiUri), ApiVersion + "/").AbsoluteUri

        If Not String.IsNullOrEmpty(strLinks) Then
            ' Each comma-separated entry has the form "<url>; rel=..."; a header with no entries
            ' leaves both results Nothing.
            Dim arrLinks As String() = strLinks.Split(","c)
            For Each strLink As String In arrLinks
                ' Splitting at the first semicolon only keeps the rel part whole. An entry with no
                ' semicolon is skipped.
                Dim arrSplitLink As String() = strLink.Split(New Char() {";"c}, 2)
                If arrSplitLink.Length >= 2 Then
                    Select Case arrSplitLink(1).Trim
                        Case "rel=previous", "rel=""previous"""
                            ' Spaces and angle brackets are trimmed from the URL, then the base
                            ' prefix is removed. If the base is L characters long, a link of base
                            ' + "products.json?page=2" yields "products.json?page=2".
                            arrResults(0) = arrSplitLink(0).Trim(" "c, "<"c, ">"c).Substring(strBaseUri.Length)
                        Case "rel=""next"""
                            arrResults(1) = arrSplitLink(0).Trim(" "c, "<"c, ">"c).Substring(strBaseUri.Length)
                    End Select
                End If
            Next
        End If

        Return arrResults
    End Function

    ''' <summary>
    ''' Same result shape as the HttpWebResponse overload. The header values from TryGetValues
    ''' are joined and split on commas, so each link is parsed on its own.
    ''' </summary>
    Private Function GetNavLinks(ByVal hrmResponse As System.Net.Http.HttpResponseMessage) As String()
        Dim arrResults As String() = New String(1) {}
        Dim strBaseUri As String = New Uri(New Uri(ApiUri), ApiVersion + "/").AbsoluteUri
        Dim lstLinks As IEnumerable(Of String) = Nothing
        If Not hrmResponse.Headers.TryGetValues("Link", lstLinks) Then
            Return arrResults
        End If
        ' Each value is parsed the same way as in the HttpWebResponse overload.
        For Each strLink As String In String.Join(",", lstLinks).Split(","c)
            Dim arrSplitLink As String() = strLink.Split(New Char() {";"c}, 2)
            If arrSplitLink.Length >= 2 Then
                Select Case arrSplitLink(1).Trim
                    Case "rel=previous", "rel=""previous"""
                        arrResults(0) = arrSplitLink(0).Trim(" "c, "<"c, ">"c).Substring(strBaseUri.Length)
                    Case "rel=""next"""
                        arrResults(1) = arrSplitLink(0).Trim(" "c, "<"c, ">"c).Substring(strBaseUri.Length)
                End Select
            End If
        Next

        Return arrResults
    End Function

    ''' <summary>
    ''' Writes the JSON text to the request as UTF-8 bytes.
    ''' </summary>
    Private Shared Sub SetRequestBody(ByVal hwrRequest As HttpWebRequest, ByVal strContent As String)
        Dim bytContent As Byte() = Text.Encoding.UTF8.GetBytes(strContent)

        ' Disposing the stream completes the body before GetResponse sends the request.
        Using reqStream As IO.Stream = hwrRequest.GetRequestStream()
            reqStream.Write(bytContent, 0, bytContent.Length)
        End Using
    End Sub

    ''' <summary>
    ''' A new settings object is returned on each call and used for both serializing and
    ''' deserializing. NullValueHandling.Ignore also stops JSON nulls from overwriting a property's
    ''' initial value in T.
    ''' </summary>
    Private Shared Function GetJsonSettings() As JsonSerializerSettings
        Return New JsonSerializerSettings() With {
            .DefaultValueHandling = DefaultValueHandling.Include,
            .NullValueHandling = NullValueHandling.Ignore
        }
    End Function

    ''' <summary>
    ''' Async GET. Unlike the blocking version, HttpClient does not throw on error statuses, so the
    ''' status is checked after the response has been logged.
    ''' </summary>
    Public Async Function ProcessGetAsync(Of T)(ByVal strEndpoint As String) As Task(Of T)
        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
        Await Me.DoRateLimitAsync

        Dim uUrl As Uri = GetApiUrl(strEndpoint)
        Dim hrmResponse As Http.HttpResponseMessage
        ' A new client per call keeps the auth header set by SetRequestAuth limited to this one
        ' request.
        Using hcClient As New Http.HttpClient()
            hcClient.DefaultRequestHeaders.Accept.Add(New Http.Headers.MediaTypeWithQualityHeaderValue("application/json"))
            SetRequestAuth(hcClient)

            hrmResponse = Await hcClient.GetAsync(uUrl)
        End Using
        ' The response content is read here, after the Using block has disposed the client. This
        ' works because GetAsync buffers the whole body by default before it returns.
        Dim strResponse As String = Await hrmResponse.Content.ReadAsStringAsync()

        ' Logging happens before the status check, so failed calls are logged too. A network
        ' failure throws out of GetAsync and is not logged.
        RequestLogger.SubmitLog("GET", uUrl, Nothing, hrmResponse.StatusCode, strResponse)

        If hrmResponse.IsSuccessStatusCode Then
            Return JsonConvert.DeserializeObject(Of T)(strResponse, GetJsonSettings)
        Else
            Throw New ShopifyException(hrmResponse.StatusCode, strResponse)
        End If
    End Function

    ''' <summary>
    ''' Async counterpart of ProcessGetNav. The links come from the HttpResponseMessage overload of
    ''' GetNavLinks.
    ''' </summary>
    Public Async Function ProcessGetNavAsync(Of T)(ByVal strEndpoint As String) As Task(Of GetResult(Of T))
        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
        Await Me.DoRateLimitAsync

        Dim uUrl As Uri = GetApiUrl(strEndpoint)
        Dim hrmResponse As Http.HttpResponseMessage
        Using hcClient As New Http.HttpClient()
            hcClient.DefaultRequestHeaders.Accept.Add(New Http.Headers.MediaTypeWithQualityHeaderValue("application/json"))
            SetRequestAuth(hcClient)

            hrmResponse = Await hcClient.GetAsync(uUrl)
        End Using
        Dim strResponse As String = Await hrmResponse.Content.ReadAsStringAsync()
        ' The Link header is parsed before the success check, but the result is only used when the
        ' status is a success.
        Dim arrLinks As String() = GetNavLinks(hrmResponse)

        RequestLogger.SubmitLog("GET", uUrl, Nothing, hrmResponse.StatusCode, strResponse)

        If hrmResponse.IsSuccessStatusCode Then
            Return New GetResult(Of T)(JsonConvert.DeserializeObject(Of T)(strResponse, GetJsonSettings), arrLinks(0), arrLinks(1))
        Else
            Throw New ShopifyException(hrmResponse.StatusCode, strResponse)
        End If
    End Function

    ''' <summary>
    ''' Async POST. The serialized body is logged alongside the reply, and an error status throws
    ''' ShopifyException after logging.
    ''' </summary>
    Public Async Function ProcessPostAsync(Of T)(ByVal strEndpoint As String, ByVal objBody As Object) As Task(Of T)
        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
        Await Me.DoRateLimitAsync

        Dim uUrl As Uri = GetApiUrl(strEndpoint)
        Dim strBody As String = JsonConvert.SerializeObject(objBody, GetJsonSettings)
        ' StringContent sets the Content-Type header to application/json with a utf-8 charset.
        Dim hcContent As System.Net.Http.HttpContent = New System.Net.Http.StringContent(strBody, Text.Encoding.UTF8, "application/json")
        Dim hrmResponse As Http.HttpResponseMessage
        Using hcClient As New Http.HttpClient()
            hcClient.DefaultRequestHeaders.Accept.Add(New Http.Headers.MediaTypeWithQualityHeaderValue("application/json"))
            SetRequestAuth(hcClient)

            hrmResponse = Await hcClient.PostAsync(uUrl, hcContent)
        End Using
        Dim strResponse As String = Await hrmResponse.Content.ReadAsStringAsync()

        RequestLogger.SubmitLog("POST", uUrl, strBody, hrmResponse.StatusCode, strResponse)

        If hrmResponse.IsSuccessStatusCode Then
            Return JsonConvert.DeserializeObject(Of T)(strResponse, GetJsonSettings)
        Else
            Throw New ShopifyException(hrmResponse.StatusCode, strResponse)
        End If
    End Function

    ''' <summary>
    ''' Async PUT, with the same body, logging and error handling as ProcessPostAsync.
    ''' </summary>
    Public Async Function ProcessPutAsync(Of T)(ByVal strEndpoint As String, ByVal objBody As Object) As Task(Of T)
        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
        Await Me.DoRateLimitAsync

        Dim uUrl As Uri = GetApiUrl(strEndpoint)
        Dim strBody As String = JsonConvert.SerializeObject(objBody, GetJsonSettings)
        Dim hcContent As System.Net.Http.HttpContent = New System.Net.Http.StringContent(strBody, Text.Encoding.UTF8, "application/json")
        Dim hrmResponse As Http.HttpResponseMessage
        Using hcClient As New Http.HttpClient()
            hcClient.DefaultRequestHeaders.Accept.Add(New Http.Headers.MediaTypeWithQualityHeaderValue("application/json"))
            SetRequestAuth(hcClient)

            hrmResponse = Await hcClient.PutAsync(uUrl, hcContent)
        End Using
        Dim strResponse As String = Await hrmResponse.Content.ReadAsStringAsync()

        RequestLogger.SubmitLog("PUT", uUrl, strBody, hrmResponse.StatusCode, strResponse)

        If hrmResponse.IsSuccessStatusCode Then
            Return JsonConvert.DeserializeObject(Of T)(strResponse, GetJsonSettings)
        Else
            Throw New ShopifyException(hrmResponse.StatusCode, strResponse)
        End If
    End Function

    ''' <summary>
    ''' Async DELETE. It completes without a value on success and throws ShopifyException after
    ''' logging an error status.
    ''' </summary>
    Public Async Function ProcessDeleteAsync(ByVal strEndpoint As String) As Task
        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
        Await Me.DoRateLimitAsync

        Dim uUrl As Uri = GetApiUrl(strEndpoint)
        Dim hrmResponse As Http.HttpResponseMessage
        Using hcClient As New Http.HttpClient()
            hcClient.DefaultRequestHeaders.Accept.Add(New Http.Headers.MediaTypeWithQualityHeaderValue("application/json"))
            SetRequestAuth(hcClient)

            hrmResponse = Await hcClient.DeleteAsync(uUrl)
        End Using
        Dim strResponse As String = Await hrmResponse.Content.ReadAsStringAsync()

        RequestLogger.SubmitLog("DELETE", uUrl, Nothing, hrmResponse.StatusCode, strResponse)

        If Not hrmResponse.IsSuccessStatusCode Then
            Throw New ShopifyException(hrmResponse.StatusCode, strResponse)
        End If
    End Function

    ''' <summary>
    ''' UTC start time of the last request. It is shared by DoRateLimit and DoRateLimitAsync, so
    ''' blocking and async calls on one instance are spaced against each other.
    ''' </summary>
    Private m_dtLastRequest As DateTime

    ''' <summary>
    ''' Same wait calculation as DoRateLimit, but it uses Task.Delay so no thread is blocked while
    ''' waiting.
    ''' </summary>
    Private Async Function DoRateLimitAsync() As Task
        Dim tsDelta As TimeSpan = DateTime.UtcNow - Me.m_dtLastRequest
        While (tsDelta < Me.ApiRateLimit)
            ' As in DoRateLimit, the loop measures again after the delay in case the timer fired
            ' slightly early.
            Await Task.Delay(CInt(Me.ApiRateLimit.TotalMilliseconds - tsDelta.TotalMilliseconds) + 10)
            tsDelta = DateTime.UtcNow - Me.m_dtLastRequest
        End While

        Me.m_dtLastRequest = DateTime.UtcNow
    End Function
End Class
