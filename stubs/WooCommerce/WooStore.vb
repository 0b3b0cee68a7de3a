' Stand-in for a WooCommerce store on WordPress: the REST routes the WooCommerce API client calls
' (wc/v3 orders, products, variations and their batch, categories, attributes; wp/v2 media; the
' jwt-auth/v1 token), served from data held in memory on http://127.0.0.1:PORT/.
' Data: POST /seed with a JSON object of collections ("orders", "products", "variations" (each with
' parent_id), "categories", "attributes", "media"), each an array of objects; a collection given
' replaces the one held. Store calls need the consumer key and secret (Basic header or query),
' media calls the token that jwt-auth/v1/token hands out for the WordPress user and password.
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Class WooStore
    Implements IDisposable

    Private Shared ReadOnly NotFoundCodes As New Dictionary(Of String, String) From {
        {"orders", "woocommerce_rest_shop_order_invalid_id"}, {"products", "woocommerce_rest_product_invalid_id"},
        {"variations", "woocommerce_rest_product_variation_invalid_id"}, {"categories", "woocommerce_rest_term_invalid"},
        {"attributes", "woocommerce_rest_attribute_invalid"}, {"media", "rest_post_invalid_id"}}

    Private ReadOnly _data As New Dictionary(Of String, List(Of JObject))
    Private ReadOnly _listener As New HttpListener()
    Private ReadOnly _key, _secret, _wpUser, _wpPass As String
    Private _token As String
    Private _nextId As Integer = 1
    Public ReadOnly Prefix As String

    Public Sub New(port As Integer, key As String, secret As String, wpUser As String, wpPass As String)
        Prefix = $"http://127.0.0.1:{port}/"
        _key = key : _secret = secret : _wpUser = wpUser : _wpPass = wpPass
        For Each name In NotFoundCodes.Keys
            _data(name) = New List(Of JObject)
        Next
        _listener.Prefixes.Add(Prefix)
    End Sub

    Public Sub Start()
        _listener.Start()
        Dim t As New Thread(AddressOf Serve) With {.IsBackground = True}
        t.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _listener.Close()
    End Sub

    ''' <summary>A copy of one collection as held now.</summary>
    Public Function Items(name As String) As List(Of JObject)
        SyncLock _data
            Return _data(name).Select(Function(o) CType(o.DeepClone(), JObject)).ToList()
        End SyncLock
    End Function

    Public Sub Seed(json As String)
        SyncLock _data
            For Each p In JObject.Parse(json).Properties()
                _data(p.Name) = p.Value.Cast(Of JObject).ToList()
                For Each o In _data(p.Name)
                    _nextId = Math.Max(_nextId, CInt(o("id")) + 1)
                Next
            Next
        End SyncLock
    End Sub

    Private Sub Serve()
        Do
            Dim ctx As HttpListenerContext
            Try
                ctx = _listener.GetContext()
            Catch ex As Exception
                Return
            End Try
            Dim status = 200, result As JToken, headers As New Dictionary(Of String, String)
            Try
                SyncLock _data
                    result = Handle(ctx.Request, headers)
                End SyncLock
            Catch ex As StoreError
                status = ex.Status
                result = New JObject(New JProperty("code", ex.Code), New JProperty("message", ex.Message), New JProperty("data", New JObject(New JProperty("status", ex.Status))))
            Catch ex As Exception
                status = 500
                result = New JObject(New JProperty("code", "internal_error"), New JProperty("message", ex.Message), New JProperty("data", New JObject(New JProperty("status", 500))))
            End Try
            Try
                Dim bytes = Encoding.UTF8.GetBytes(result.ToString(Formatting.None))
                ctx.Response.StatusCode = status
                ctx.Response.ContentType = "application/json; charset=UTF-8"
                For Each h In headers
                    ctx.Response.AddHeader(h.Key, h.Value)
                Next
                ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
                ctx.Response.Close()
            Catch ex As Exception
            End Try
        Loop
    End Sub

    Private Class StoreError
        Inherits Exception
        Public ReadOnly Code As String, Status As Integer
        Public Sub New(status As Integer, code As String, message As String)
            MyBase.New(message)
            Me.Status = status : Me.Code = code
        End Sub
    End Class

    Private Function Handle(req As HttpListenerRequest, headers As Dictionary(Of String, String)) As JToken
        Dim path = req.Url.AbsolutePath.TrimEnd("/"c)
        Dim q = req.QueryString
        Dim raw As Byte()
        Using ms As New IO.MemoryStream()
            req.InputStream.CopyTo(ms)
            raw = ms.ToArray()
        End Using
        Dim body = Function() JToken.Parse(Encoding.UTF8.GetString(raw))
        Dim m As Match

        If path = "/seed" AndAlso req.HttpMethod = "POST" Then
            Seed(Encoding.UTF8.GetString(raw))
            Return New JObject()
        End If

        If path = "/wp-json/jwt-auth/v1/token" AndAlso req.HttpMethod = "POST" Then
            Dim login = body()
            If CStr(login("username")) <> _wpUser OrElse CStr(login("password")) <> _wpPass Then Throw New StoreError(403, "[jwt_auth] incorrect_password", "The password you entered is incorrect.")
            ' The store's JWT plugin hands out signed tokens that each stay valid until they
            ' expire. Here only the latest GUID is held, so a second login makes every earlier
            ' token fail with 401, and a token never expires.
            _token = Guid.NewGuid().ToString("N")
            Return New JObject(New JProperty("token", _token), New JProperty("user_nicename", _wpUser))
        End If

        m = Regex.Match(path, "^/wp-json/wp/v2/media(?:/(\d+))?$")
        If m.Success Then
            If _token Is Nothing OrElse req.Headers("Authorization") <> "Bearer " & _token Then Throw New StoreError(401, "rest_not_logged_in", "You are not currently logged in.")
            If m.Groups(1).Success Then
                If req.HttpMethod <> "DELETE" Then Return Find("media", m.Groups(1).Value)
                If q("force") <> "true" Then Throw New StoreError(501, "rest_trash_not_supported", "Attachments do not support trashing. Set 'force' to true to delete.")
                Dim gone = Find("media", m.Groups(1).Value)
                _data("media").Remove(gone)
                Return New JObject(New JProperty("deleted", True), New JProperty("previous", gone))
            End If
            If req.HttpMethod = "POST" Then
                ' The file name is read only from a Content-Disposition header over a raw body.
                ' WordPress also accepts a multipart/form-data upload with a file field; this stub
                ' answers that with 400 rest_upload_no_data unless such a header is sent too.
                Dim fileName = Regex.Match(If(req.Headers("Content-Disposition"), ""), "filename=""?([^"";]+)").Groups(1).Value
                If fileName = "" OrElse raw.Length = 0 Then Throw New StoreError(400, "rest_upload_no_data", "No data supplied.")
                Return Create("media", New JObject(New JProperty("slug", IO.Path.GetFileNameWithoutExtension(fileName).ToLowerInvariant()),
                    New JProperty("mime_type", req.ContentType), New JProperty("source_url", Prefix & "wp-content/uploads/" & fileName)))
            End If
            Return Page(_data("media"), q, headers, True)
        End If

        If Not path.StartsWith("/wp-json/wc/v3/") Then Throw New StoreError(404, "rest_no_route", "No route was found matching the URL and request method.")
        Dim auth = req.Headers("Authorization")
        Dim basic = "Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes(_key & ":" & _secret))
        If auth <> basic AndAlso Not (q("consumer_key") = _key AndAlso q("consumer_secret") = _secret) Then Throw New StoreError(401, "woocommerce_rest_cannot_view", "Sorry, you cannot list resources.")
        path = path.Substring("/wp-json/wc/v3/".Length)

        m = Regex.Match(path, "^products/(\d+)/variations(?:/(batch))?$")
        If m.Success Then
            Dim product = Find("products", m.Groups(1).Value)
            Dim pid = CInt(product("id"))
            If m.Groups(2).Value <> "batch" Then Return Page(_data("variations").Where(Function(v) CInt(v("parent_id")) = pid), q, headers)
            Return Batch(product, CType(body(), JObject))
        End If

        m = Regex.Match(path, "^(orders|products/categories|products/attributes|products)(?:/(\d+))?$")
        If Not m.Success Then Throw New StoreError(404, "rest_no_route", "No route was found matching the URL and request method.")
        Dim name = m.Groups(1).Value.Replace("products/", "")
        If m.Groups(2).Success Then
            Dim item = Find(name, m.Groups(2).Value)
            Select Case req.HttpMethod
                Case "PUT", "POST"
                    Merge(item, CType(body(), JObject))
                Case "DELETE"
                    ' For categories and attributes, the store refuses a DELETE without force=true
                    ' with a 501 woocommerce_rest_trash_not_supported error. Here they stay in the
                    ' list with a status of trash, as orders and products do in both.
                    If q("force") = "true" Then _data(name).Remove(item) Else item("status") = "trash"
            End Select
            Return item
        End If
        If req.HttpMethod = "POST" Then
            Dim item = CType(body(), JObject)
            If name = "products" Then
                If item("status") Is Nothing Then item("status") = "publish"
                If item("type") Is Nothing Then item("type") = "simple"
                item("variations") = New JArray()
            End If
            Return Create(name, item)
        End If

        If name = "attributes" Then Return New JArray(_data(name))
        Dim list As IEnumerable(Of JObject) = _data(name)
        Dim statuses = If(q("status"), "any").Split(","c)
        If name = "orders" OrElse name = "products" Then list = list.Where(Function(o) If(statuses.Contains("any"), CStr(o("status")) <> "trash", statuses.Contains(CStr(o("status")))))
        If q("after") IsNot Nothing Then list = list.Where(Function(o) CDate(o("date_created_gmt")) > Date.Parse(q("after"), Globalization.CultureInfo.InvariantCulture))
        If q("sms_downloaded") IsNot Nothing Then list = list.Where(Function(o) (MetaValue(o, "_sms_downloaded") = "yes") = (q("sms_downloaded") = "yes"))
        ' Lists are ordered by id here, highest first unless order=asc. The store's own default
        ' orderby for orders and products is the creation date, so seeded records whose dates are
        ' out of id order come back in another order than the store would give.
        list = If(q("order") = "asc", list.OrderBy(Function(o) CInt(o("id"))), list.OrderByDescending(Function(o) CInt(o("id"))))
        Return Page(list, q, headers)
    End Function

    Private Function Find(name As String, id As String) As JObject
        Dim item = _data(name).FirstOrDefault(Function(o) CStr(o("id")) = id)
        If item Is Nothing Then Throw New StoreError(404, NotFoundCodes(name), "Invalid ID.")
        Return item
    End Function

    Private Function Create(name As String, item As JObject) As JObject
        item("id") = _nextId
        _nextId += 1
        _data(name).Add(item)
        Return item
    End Function

    Private Shared Function MetaValue(o As JObject, key As String) As String
        Return CStr(If(o("meta_data"), New JArray()).FirstOrDefault(Function(e) CStr(e("key")) = key)?("value"))
    End Function

    ''' <summary>
    ''' Top-level fields replace the held ones, except: meta_data entries update the entry with the
    ''' same id or key (else are added); line and fee arrays update the line with the same id (else
    ''' are added), and a fee line sent with a null name, or a line with a null product_id, is removed.
    ''' </summary>
    Private Sub Merge(item As JObject, changes As JObject)
        changes.Remove("id")
        For Each p In changes.Properties()
            If p.Name = "meta_data" OrElse p.Name.EndsWith("_lines") OrElse p.Name = "line_items" Then
                If TypeOf item(p.Name) IsNot JArray Then item(p.Name) = New JArray()
                Dim held = CType(item(p.Name), JArray)
                For Each entry As JObject In p.Value
                    Dim match = held.Cast(Of JObject).FirstOrDefault(Function(e) If(entry("id") IsNot Nothing, CStr(e("id")) = CStr(entry("id")), p.Name = "meta_data" AndAlso CStr(e("key")) = CStr(entry("key"))))
                    Dim removed = (entry.ContainsKey("name") AndAlso entry("name").Type = JTokenType.Null) OrElse (entry.ContainsKey("product_id") AndAlso entry("product_id").Type = JTokenType.Null)
                    If match IsNot Nothing AndAlso removed Then
                        match.Remove()
                    ElseIf match IsNot Nothing Then
                        For Each f In entry.Properties()
                            match(f.Name) = f.Value
                        Next
                    ElseIf Not removed Then
                        If entry("id") Is Nothing Then entry("id") = _nextId : _nextId += 1
                        held.Add(entry)
                    End If
                Next
            Else
                item(p.Name) = p.Value
            End If
        Next
    End Sub

    ''' <summary>Lists per_page (default 10) items of page (default 1), with the WordPress paging headers.</summary>
    Private Function Page(list As IEnumerable(Of JObject), q As Specialized.NameValueCollection, headers As Dictionary(Of String, String), Optional strictPages As Boolean = False) As JArray
        Dim all = list.ToList()
        ' WordPress accepts per_page only from 1 to 100 and answers 400 rest_invalid_param
        ' otherwise. This stub takes any number: above 100 gives one larger page, and per_page=0
        ' makes the CInt of an infinite or NaN page count throw, which Serve answers with a 500
        ' internal_error.
        Dim perPage = If(q("per_page") Is Nothing, 10, Integer.Parse(q("per_page")))
        Dim pageNo = If(q("page") Is Nothing, 1, Integer.Parse(q("page")))
        Dim totalPages = CInt(Math.Ceiling(all.Count / perPage))
        If strictPages AndAlso pageNo > totalPages AndAlso all.Count > 0 Then Throw New StoreError(400, "rest_post_invalid_page_number", "The page number requested is larger than the number of pages available.")
        headers("X-WP-Total") = all.Count.ToString()
        headers("X-WP-TotalPages") = totalPages.ToString()
        Return New JArray(all.Skip((pageNo - 1) * perPage).Take(perPage))
    End Function

    ''' <summary>
    ''' create, update and delete of one product's variations; an update or delete of a variation the
    ''' product does not hold answers an error item in its place, as the store does.
    ''' </summary>
    Private Function Batch(product As JObject, changes As JObject) As JObject
        Dim pid = CInt(product("id"))
        If TypeOf product("variations") IsNot JArray Then product("variations") = New JArray()
        Dim ids = CType(product("variations"), JArray)
        Dim result As New JObject()
        Dim own = Function(id As JToken) _data("variations").FirstOrDefault(Function(v) CInt(v("parent_id")) = pid AndAlso CStr(v("id")) = CStr(id))
        Dim invalid = Function(id As JToken) New JObject(New JProperty("id", id), New JProperty("error", New JObject(New JProperty("code", NotFoundCodes("variations")), New JProperty("message", "Invalid ID."), New JProperty("data", New JObject(New JProperty("status", 400))))))
        If changes("create") IsNot Nothing Then
            result("create") = New JArray(changes("create").Cast(Of JObject).Select(Function(v)
                                                                                         v("parent_id") = pid
                                                                                         Dim made = Create("variations", v)
                                                                                         ids.Add(made("id"))
                                                                                         Return made
                                                                                     End Function).ToList())
        End If
        If changes("update") IsNot Nothing Then
            result("update") = New JArray(changes("update").Cast(Of JObject).Select(Function(v)
                                                                                         Dim held = own(v("id"))
                                                                                         If held Is Nothing Then Return invalid(v("id"))
                                                                                         Merge(held, v)
                                                                                         Return held
                                                                                     End Function).ToList())
        End If
        If changes("delete") IsNot Nothing Then
            result("delete") = New JArray(changes("delete").Select(Function(id)
                                                                       Dim held = own(id)
                                                                       If held Is Nothing Then Return invalid(id)
                                                                       _data("variations").Remove(held)
                                                                       ids.Where(Function(x) CStr(x) = CStr(id)).ToList().ForEach(Sub(x) x.Remove())
                                                                       Return held
                                                                   End Function).ToList())
        End If
        Return result
    End Function

End Class
