Imports System.Globalization
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json.Linq

''' <summary>
''' Client of a WooCommerce store's REST API (wc/v3) and of the WordPress media library behind it
''' (wp/v2, logged in through the JWT plugin). A store error raises WooCommerceException with the
''' store's code and the HTTP status.
''' </summary>
Public Class WooCommerceApi

    ''' <summary>
    ''' One client serves every instance. Its own timeout is switched off because each request gets
    ''' its limit from the Timeout property through a cancellation token in SendAsync, and a client
    ''' limit would otherwise cut in first.
    ''' </summary>
    Private Shared ReadOnly _http As New HttpClient() With {.Timeout = System.Threading.Timeout.InfiniteTimeSpan}
    ''' <summary>
    ''' Null-valued model properties are left out of JSON bodies, so properties the caller left
    ''' unset are not sent at all.
    ''' </summary>
    Private Shared ReadOnly _jsonOut As New JsonSerializerSettings With {.NullValueHandling = NullValueHandling.Ignore}

    Private ReadOnly _siteUrl, _apiKey, _apiSecret As String
    Private ReadOnly _accessMethod As WooCommerceAccessMethod
    Private ReadOnly _rateLimit As TimeSpan
    ''' <summary>
    ''' Lets one caller at a time in WaitForRateLimitAsync, so _lastRequest is read and written by
    ''' one caller at a time, per instance.
    ''' </summary>
    Private ReadOnly _rateLock As New SemaphoreSlim(1, 1)
    ''' <summary>
    ''' MinValue makes the first wait negative (MinValue + limit - now), so the first request goes
    ''' out at once.
    ''' </summary>
    Private _lastRequest As DateTime = DateTime.MinValue
    ''' <summary>
    ''' Stays Nothing until JWTAuthenticate succeeds; until then media calls carry no Authorization
    ''' header.
    ''' </summary>
    Private _jwtToken As String

    Public Sub New(strSiteUrl As String, strApiKey As String, strApiSecret As String, amAccessMethod As WooCommerceAccessMethod, tsRateLimit As TimeSpan)
        ' SendAsync appends "/wp-json/", so a site URL given with a trailing slash would otherwise
        ' produce "//wp-json/".
        _siteUrl = strSiteUrl.TrimEnd("/"c)
        _apiKey = strApiKey
        _apiSecret = strApiSecret
        _accessMethod = amAccessMethod
        _rateLimit = tsRateLimit
    End Sub

    ''' <summary>
    ''' Sent as per_page. GetPagedAsync turns zero or less into 100, but the attribute size is
    ''' passed through unchanged.
    ''' </summary>
    Public Property OrderDownloadChunkSize As Integer = 100
    Public Property ProductDownloadChunkSize As Integer = 100
    Public Property CategoryDownloadChunkSize As Integer = 100
    Public Property AttributeDownloadChunkSize As Integer = 100
    ''' <summary>Zero or less waits without limit.</summary>
    Public Property Timeout As TimeSpan = TimeSpan.FromSeconds(100)
    ''' <summary>When set, each request carries this parameter with the current ticks.</summary>
    Public Property CacheBusingParamName As String
    Public Property UserAgent As String
    Public Property WpMediaUsername As String
    Public Property WpMediaPassword As String

#Region " Orders "

    ''' <summary>
    ''' Orders in ascending ID order, all pages. The store has no "ID above" filter, so orders up to
    ''' intAfterId are dropped here; intRecordLimit (-1: none) caps the count.
    ''' </summary>
    Public Function DownloadOrdersAsync(Optional intRecordLimit As Integer = -1, Optional intAfterId As Integer? = Nothing, Optional dtAfterDate As DateTime? = Nothing, Optional strStatus As String = Nothing, Optional dicExtraParams As Dictionary(Of String, String) = Nothing) As Task(Of List(Of WooCommerceOrder))
        ' Params copies the caller's extra parameters, so the keys set below override theirs
        ' without changing the caller's dictionary.
        Dim q = Params(dicExtraParams)
        q("orderby") = "id"
        q("order") = "asc"
        If strStatus IsNot Nothing Then q("status") = strStatus
        ' Formatted with the invariant culture and no offset, e.g. "2024-01-05T08:30:00", so local
        ' culture settings cannot change digits or separators.
        If dtAfterDate.HasValue Then q("after") = dtAfterDate.Value.ToString("yyyy-MM-dd'T'HH:mm:ss", CultureInfo.InvariantCulture)
        ' Every page is still fetched from the start, and the filter runs per page. With
        ' intAfterId 250, orders 1-250 are dropped, and the record limit counts only orders that
        ' were kept.
        Return GetPagedAsync(Of WooCommerceOrder)("wc/v3/orders", OrderDownloadChunkSize, q, Function(o) Not intAfterId.HasValue OrElse o.ID > intAfterId.Value, intRecordLimit)
    End Function

    Public Function DownloadOrderAsync(intOrderId As Integer) As Task(Of WooCommerceOrder)
        Return RequestAsync(Of WooCommerceOrder)(HttpMethod.Get, $"wc/v3/orders/{intOrderId}")
    End Function

    Public Function DownloadOrder(intOrderId As Integer) As WooCommerceOrder
        ' The async chain starts on a thread-pool thread, so blocking on GetResult does not wait
        ' on the caller's own synchronization context.
        Return Task.Run(Function() DownloadOrderAsync(intOrderId)).GetAwaiter().GetResult()
    End Function

    ''' <summary>
    ''' Sends the order's line totals and quantities and its fee lines. The store deletes a fee line
    ''' sent with a null name, so fee lines the store holds that are no longer in the order go that way.
    ''' </summary>
    Public Sub UpdateOrderLines(wcoOrder As WooCommerceOrder)
        ' Relies on the update body holding a fee_lines array, which is extended in place below.
        Dim body = JObject.FromObject(wcoOrder.ToOrderLineItemUpdateWithFees())
        Dim fees = CType(body("fee_lines"), JArray)
        ' One extra GET fetches the store's current fee lines. Matching is by ID only, so each
        ' stored fee whose ID the local order lacks gets {id, name: null}.
        For Each fee In DownloadOrder(wcoOrder.ID).FeeLines
            If Not wcoOrder.FeeLines.Any(Function(f) f.ID = fee.ID) Then fees.Add(New JObject(New JProperty("id", fee.ID), New JProperty("name", JValue.CreateNull())))
        Next
        ' The PUT's response is read as JSON but not used.
        Task.Run(Function() RequestAsync(Of JToken)(HttpMethod.Put, $"wc/v3/orders/{wcoOrder.ID}", Nothing, body)).GetAwaiter().GetResult()
    End Sub

    Public Sub SetOrderStatus(intOrderId As Integer, strStatus As String)
        Dim body As New JObject(New JProperty("status", strStatus))
        Task.Run(Function() RequestAsync(Of JToken)(HttpMethod.Put, $"wc/v3/orders/{intOrderId}", Nothing, body)).GetAwaiter().GetResult()
    End Sub

    ''' <summary>Sets each key's meta value (a Nothing value is sent as null).</summary>
    Public Function SetOrderMetadataAsync(intOrderId As Integer, dicValues As Dictionary(Of String, String)) As Task
        ' {"note": Nothing} becomes [{"key":"note","value":null}]. Keys not in the dictionary are
        ' not sent.
        Dim body As New JObject(New JProperty("meta_data", New JArray(dicValues.Select(Function(p) New JObject(New JProperty("key", p.Key), New JProperty("value", If(p.Value Is Nothing, JValue.CreateNull(), New JValue(p.Value))))))))
        Return RequestAsync(Of JToken)(HttpMethod.Put, $"wc/v3/orders/{intOrderId}", Nothing, body)
    End Function

#End Region

#Region " Products "

    Public Function DownloadProductsAsync(Optional strStatus As String = Nothing, Optional dicExtraParams As Dictionary(Of String, String) = Nothing) As Task(Of List(Of WooCommerceProduct))
        Dim q = Params(dicExtraParams)
        If strStatus IsNot Nothing Then q("status") = strStatus
        Return GetPagedAsync(Of WooCommerceProduct)("wc/v3/products", ProductDownloadChunkSize, q)
    End Function

    Public Function DownloadProductAsync(intProductId As Integer) As Task(Of WooCommerceProduct)
        Return RequestAsync(Of WooCommerceProduct)(HttpMethod.Get, $"wc/v3/products/{intProductId}")
    End Function

    Public Function UploadNewProductAsync(wcpProduct As WooCommerceProduct) As Task(Of WooCommerceProduct)
        Return RequestAsync(Of WooCommerceProduct)(HttpMethod.Post, "wc/v3/products", Nothing, wcpProduct)
    End Function

    Public Function UpdateExistingProductAsync(wcpProduct As WooCommerceProduct) As Task(Of WooCommerceProduct)
        Return RequestAsync(Of WooCommerceProduct)(HttpMethod.Put, $"wc/v3/products/{wcpProduct.ID}", Nothing, wcpProduct)
    End Function

    Public Function DeleteProductAsync(intProductId As Integer) As Task
        ' force=true deletes the product outright instead of moving it to the trash.
        Return RequestAsync(Of JToken)(HttpMethod.Delete, $"wc/v3/products/{intProductId}", Params(Nothing, "force", "true"))
    End Function

    ''' <summary>Each variation gets ParentID = intProductId.</summary>
    Public Async Function DownloadProductVariationsAsync(intProductId As Integer, Optional dicExtraParams As Dictionary(Of String, String) = Nothing) As Task(Of List(Of WooCommerceProductVariation))
        ' The variations path already names the parent. ParentID is filled in afterwards so each
        ' item carries it.
        Dim result = Await GetPagedAsync(Of WooCommerceProductVariation)($"wc/v3/products/{intProductId}/variations", ProductDownloadChunkSize, Params(dicExtraParams)).ConfigureAwait(False)
        result.ForEach(Sub(v) v.ParentID = intProductId)
        Return result
    End Function

    Public Function DownloadProductVariations(intProductId As Integer, Optional dicExtraParams As Dictionary(Of String, String) = Nothing) As List(Of WooCommerceProductVariation)
        Return Task.Run(Function() DownloadProductVariationsAsync(intProductId, dicExtraParams)).GetAwaiter().GetResult()
    End Function

    ''' <summary>
    ''' One batch call; a Nothing list is left out. The store answers item errors inside the batch,
    ''' so the first of them is raised as a WooCommerceException.
    ''' </summary>
    Public Async Function SyncProductVariationAsync(intProductId As Integer, lstCreate As List(Of WooCommerceProductVariation), lstUpdate As List(Of WooCommerceProductVariation), lstDeleteIds As List(Of Integer)) As Task(Of WooCommerceProductVariationSyncResult)
        Dim body As New JObject()
        Dim ser = JsonSerializer.Create(_jsonOut)
        ' Create and update lists use the null-omitting settings. Delete is a plain array of IDs.
        If lstCreate IsNot Nothing Then body("create") = JArray.FromObject(lstCreate, ser)
        If lstUpdate IsNot Nothing Then body("update") = JArray.FromObject(lstUpdate, ser)
        If lstDeleteIds IsNot Nothing Then body("delete") = JArray.FromObject(lstDeleteIds)
        Dim result = Await RequestAsync(Of JObject)(HttpMethod.Post, $"wc/v3/products/{intProductId}/variations/batch", Nothing, body).ConfigureAwait(False)
        ' Searches every array in the answer (create, update, delete) for an item's error object
        ' and takes the first one found. A missing data.status becomes status 0.
        Dim err = result.SelectTokens("$.*[*].error").FirstOrDefault()
        If err IsNot Nothing Then Throw New WooCommerceException(CStr(err("message")), CStr(err("code")), If(CType(err.SelectToken("data.status"), Integer?), 0))
        ' Reached only when no item reported an error.
        Return result.ToObject(Of WooCommerceProductVariationSyncResult)()
    End Function

    Public Function DownloadCategoriesAsync(Optional dicExtraParams As Dictionary(Of String, String) = Nothing) As Task(Of List(Of WooCommerceProductCategory))
        Return GetPagedAsync(Of WooCommerceProductCategory)("wc/v3/products/categories", CategoryDownloadChunkSize, Params(dicExtraParams))
    End Function

    Public Function UploadNewCategoryAsync(wcpcCategory As WooCommerceProductCategory) As Task(Of WooCommerceProductCategory)
        Return RequestAsync(Of WooCommerceProductCategory)(HttpMethod.Post, "wc/v3/products/categories", Nothing, wcpcCategory)
    End Function

    ''' <summary>The store answers every attribute at once (no pages, no paging headers).</summary>
    Public Function DownloadAttributeDefinitionsAsync(Optional dicExtraParams As Dictionary(Of String, String) = Nothing) As Task(Of List(Of WooCommerceProductAttributeDefinition))
        ' One GET with per_page from AttributeDownloadChunkSize and no page loop.
        Return RequestAsync(Of List(Of WooCommerceProductAttributeDefinition))(HttpMethod.Get, "wc/v3/products/attributes", Params(dicExtraParams, "per_page", AttributeDownloadChunkSize.ToString()))
    End Function

#End Region

#Region " WordPress media "

    ''' <summary>Logs in with WpMediaUsername/WpMediaPassword; the media calls then send the token.</summary>
    Public Sub JWTAuthenticate()
        Dim body As New JObject(New JProperty("username", WpMediaUsername), New JProperty("password", WpMediaPassword))
        ' Sent with media=True, so no store credentials are added. If the answer lacks "token",
        ' _jwtToken becomes Nothing.
        _jwtToken = Task.Run(Function() RequestAsync(Of JObject)(HttpMethod.Post, "jwt-auth/v1/token", Nothing, body, True)).GetAwaiter().GetResult().Value(Of String)("token")
    End Sub

    Public Function ListImagesAsync() As Task(Of List(Of WPImage))
        ' Media pages are fixed at 100 items and ignore the chunk-size properties.
        Return GetPagedAsync(Of WPImage)("wp/v2/media", 100, Params(Nothing), media:=True)
    End Function

    Public Function UploadNewImageAsync(strFileName As String, strContentType As String, abytData As Byte()) As Task(Of WPImage)
        Dim content As New ByteArrayContent(abytData)
        content.Headers.ContentType = New MediaTypeHeaderValue(strContentType)
        ' The file name is quoted by hand so names with spaces stay one header value.
        content.Headers.ContentDisposition = New ContentDispositionHeaderValue("attachment") With {.FileName = """" & strFileName & """"}
        ' RequestAsync passes this HttpContent on unchanged instead of serializing it.
        Return RequestAsync(Of WPImage)(HttpMethod.Post, "wp/v2/media", Nothing, content, True)
    End Function

    Public Function DeleteImageAsync(intMediaId As Integer) As Task
        ' force=true removes the media item for good instead of trashing it.
        Return RequestAsync(Of JToken)(HttpMethod.Delete, $"wp/v2/media/{intMediaId}", Params(Nothing, "force", "true"), Nothing, True)
    End Function

#End Region

#Region " Requests "

    ''' <summary>
    ''' Pairs are read two at a time as key then value. A trailing odd item is ignored because the
    ''' loop stops at Length-2, so ("force","true") yields force=true.
    ''' </summary>
    Private Shared Function Params(extra As Dictionary(Of String, String), ParamArray pairs As String()) As Dictionary(Of String, String)
        Dim q = If(extra Is Nothing, New Dictionary(Of String, String), New Dictionary(Of String, String)(extra))
        For i = 0 To pairs.Length - 2 Step 2
            q(pairs(i)) = pairs(i + 1)
        Next
        Return q
    End Function

    ''' <summary>
    ''' Reads page after page until the page count in X-WP-TotalPages is reached (or, without that
    ''' header, a page comes back short) or intLimit (-1: none) items were kept.
    ''' </summary>
    Private Async Function GetPagedAsync(Of T)(path As String, perPage As Integer, query As Dictionary(Of String, String), Optional keep As Func(Of T, Boolean) = Nothing, Optional intLimit As Integer = -1, Optional media As Boolean = False) As Task(Of List(Of T))
        Dim result As New List(Of T)
        ' Guards against a zero or negative page size, which would otherwise ask the store for
        ' per_page=0.
        If perPage <= 0 Then perPage = 100
        ' Writes into the dictionary the caller passed. The callers build it fresh with Params.
        query("per_page") = perPage.ToString()
        Dim page = 1
        Do
            query("page") = page.ToString()
            Dim r = Await SendAsync(HttpMethod.Get, path, query, Nothing, media).ConfigureAwait(False)
            Dim items = JsonConvert.DeserializeObject(Of List(Of T))(r.Body)
            result.AddRange(If(keep Is Nothing, items, items.Where(keep)))
            ' Checked after each page. With a limit of 150 and pages of 100, page 2 brings the
            ' count to 200 and Take returns the first 150.
            If intLimit >= 0 AndAlso result.Count >= intLimit Then Return result.Take(intLimit).ToList()
            Dim values As IEnumerable(Of String) = Nothing, totalPages As Integer
            ' With X-WP-TotalPages 3, pages 1 to 3 are read. Without the header, a full page (100
            ' of 100) asks for the next one and a shorter page ends the loop.
            Dim more = If(r.Headers.TryGetValues("X-WP-TotalPages", values) AndAlso Integer.TryParse(values.First(), totalPages), page < totalPages, items.Count >= perPage)
            ' An empty page ends the loop even when the header promised more, so the loop cannot
            ' keep asking for empty pages.
            If Not more OrElse items.Count = 0 Then Return result
            page += 1
        Loop
    End Function

    ''' <summary>body: an HttpContent as it is, or an object sent as JSON.</summary>
    Private Async Function RequestAsync(Of T)(method As HttpMethod, path As String, Optional query As Dictionary(Of String, String) = Nothing, Optional body As Object = Nothing, Optional media As Boolean = False) As Task(Of T)
        Dim content = TryCast(body, HttpContent)
        If content Is Nothing AndAlso body IsNot Nothing Then
            ' A JToken is sent compactly as it stands. Any other object is serialized with the
            ' null-omitting settings.
            content = New StringContent(If(TypeOf body Is JToken, CType(body, JToken).ToString(Formatting.None), JsonConvert.SerializeObject(body, _jsonOut)), Encoding.UTF8, "application/json")
        End If
        ' SendAsync enumerates the query, so a missing one becomes an empty dictionary.
        Dim r = Await SendAsync(method, path, If(query, New Dictionary(Of String, String)), content, media).ConfigureAwait(False)
        ' Deletes and other calls whose answer is not needed still parse it, as JToken.
        Return JsonConvert.DeserializeObject(Of T)(r.Body)
    End Function

    ''' <summary>
    ''' Store calls authenticate as the access method says (Basic header or consumer_key and
    ''' consumer_secret in the query); media calls send the JWT token. Requests are spaced at least
    ''' the rate limit apart.
    ''' </summary>
    Private Async Function SendAsync(method As HttpMethod, path As String, query As Dictionary(Of String, String), content As HttpContent, media As Boolean) As Task(Of (Body As String, Headers As HttpResponseHeaders))
        Dim q = query.Select(Function(p) Uri.EscapeDataString(p.Key) & "=" & Uri.EscapeDataString(p.Value)).ToList()
        ' Ticks change on every call, so an intermediate cache holds no stored answer for the
        ' exact URL.
        If Not String.IsNullOrEmpty(CacheBusingParamName) Then q.Add(Uri.EscapeDataString(CacheBusingParamName) & "=" & DateTime.UtcNow.Ticks)
        ' Query credentials go only on store calls. Media calls rely on the JWT bearer instead.
        If Not media AndAlso _accessMethod = WooCommerceAccessMethod.WPJsonWithQueryAuth Then
            q.Add("consumer_key=" & Uri.EscapeDataString(_apiKey))
            q.Add("consumer_secret=" & Uri.EscapeDataString(_apiSecret))
        End If
        ' Disposing the request also disposes its content, including uploaded image bytes.
        Using req As New HttpRequestMessage(method, _siteUrl & "/wp-json/" & path & If(q.Count > 0, "?" & String.Join("&", q), "")) With {.Content = content}
            If media Then
                ' A media call made before JWTAuthenticate is sent without credentials.
                If _jwtToken IsNot Nothing Then req.Headers.Authorization = New AuthenticationHeaderValue("Bearer", _jwtToken)
            ElseIf _accessMethod = WooCommerceAccessMethod.WPJsonWithAuthHeader Then
                ' Base64 of "key:secret" in UTF-8, as HTTP Basic expects.
                req.Headers.Authorization = New AuthenticationHeaderValue("Basic", Convert.ToBase64String(Encoding.UTF8.GetBytes(_apiKey & ":" & _apiSecret)))
            End If
            ' Added without validation so a user agent that does not parse as product tokens is
            ' still sent.
            If Not String.IsNullOrEmpty(UserAgent) Then req.Headers.TryAddWithoutValidation("User-Agent", UserAgent)
            ' The wait comes after the request is built and right before sending, so the spacing
            ' is measured between send starts.
            Await WaitForRateLimitAsync().ConfigureAwait(False)
            ' Timeout of zero or less becomes infinite. The token covers sending and, since the
            ' response is buffered, reading it too.
            Using cts As New CancellationTokenSource(If(Timeout > TimeSpan.Zero, Timeout, System.Threading.Timeout.InfiniteTimeSpan))
                Using resp = Await _http.SendAsync(req, cts.Token).ConfigureAwait(False)
                    Dim text = Await resp.Content.ReadAsStringAsync().ConfigureAwait(False)
                    ' Every non-success status throws, carrying the store's error code where its
                    ' body has one.
                    If Not resp.IsSuccessStatusCode Then Throw ToException(text, CInt(resp.StatusCode))
                    Return (text, resp.Headers)
                End Using
            End Using
        End Using
    End Function

    Private Async Function WaitForRateLimitAsync() As Task
        Await _rateLock.WaitAsync().ConfigureAwait(False)
        Try
            ' With a 500 ms limit and the last request 200 ms ago, the wait is 300 ms. A zero
            ' limit never waits.
            Dim wait = _lastRequest + _rateLimit - DateTime.UtcNow
            ' The lock is held during the delay, so concurrent callers queue and each is spaced
            ' from the one before.
            If wait > TimeSpan.Zero Then Await Task.Delay(wait).ConfigureAwait(False)
            ' Stamped after the delay, in UTC, so the next caller measures from this send.
            _lastRequest = DateTime.UtcNow
        Finally
            ' Released in Finally so a failed delay cannot leave every later request waiting
            ' forever.
            _rateLock.Release()
        End Try
    End Function

    ''' <summary>The store's error body is {code, message, data:{status}}; other bodies keep only the status.</summary>
    Private Shared Function ToException(text As String, status As Integer) As WooCommerceException
        Dim err As JObject = Nothing
        Try
            ' A body that parses as an array or a plain value is not an object and yields Nothing.
            err = TryCast(JToken.Parse(text), JObject)
        Catch ex As JsonException
        End Try
        ' Non-JSON bodies, such as an HTML error page, give a message like "HTTP 502" with no
        ' code.
        If err Is Nothing Then Return New WooCommerceException($"HTTP {status}", Nothing, status)
        ' A JSON error without "message" falls back to "HTTP <status>". The code is Nothing when
        ' the body has none.
        Return New WooCommerceException(If(CStr(err("message")), $"HTTP {status}"), CStr(err("code")), status)
    End Function

#End Region

End Class
