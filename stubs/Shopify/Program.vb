' Stand-in for a Shopify store's Admin REST API (version 2023-10) as the Shopify client library
' (Valtatia.Shopify) calls it: products (paged by Link header and page_info), variants, orders (since_id,
' ids, fields), order update (tags), order close, transactions (capture), fulfillment orders,
' fulfillments, and the client-credentials token. Data is held in memory as JSON objects.
' POST /seed {"products":[...],"orders":[...]} adds data (an order may carry "transactions" and
' "fulfillment_orders"; without the latter one open fulfillment order is made from its lines) and
' returns it with the ids given.
' Usage: mono Shopify.exe [port=5081] [apiKey=demo-key] [apiPassword=demo-pass] [accessToken=demo-token]
'        listens on http://127.0.0.1:port/ only; ApiUrl http://127.0.0.1:port/admin/api/; token URL
'        http://127.0.0.1:port/admin/oauth/access_token (client id/secret = apiKey/apiPassword).
Imports System.Collections.Specialized
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Module Program

    Private ReadOnly Products As New List(Of JObject), Orders As New List(Of JObject)
    Private ReadOnly Transactions As New List(Of JObject), FulfillmentOrders As New List(Of JObject)
    Private ReadOnly Tokens As New Dictionary(Of String, DateTime)
    Private ApiKey, ApiPassword, AccessToken As String
    Private LastId As Long = 1000

    Private Class ApiError
        Inherits Exception
        Public ReadOnly Status As Integer
        Public Sub New(intStatus As Integer, strMessage As String)
            MyBase.New(strMessage)
            Status = intStatus
        End Sub
    End Class

    Sub Main(args As String())
        Dim strPort = If(args.Length > 0, args(0), "5081")
        ApiKey = If(args.Length > 1, args(1), "demo-key")
        ApiPassword = If(args.Length > 2, args(2), "demo-pass")
        AccessToken = If(args.Length > 3, args(3), "demo-token")
        Dim hlListener As New HttpListener()
        hlListener.Prefixes.Add("http://127.0.0.1:" & strPort & "/")
        hlListener.Start()
        Console.WriteLine("Shopify stand-in listening on http://127.0.0.1:" & strPort & "/")
        Do
            Dim ctx = hlListener.GetContext()
            Try
                Handle(ctx)
            Catch ex As ApiError
                Reply(ctx, ex.Status, New JObject From {{"errors", ex.Message}})
            Catch ex As Exception
                Console.Error.WriteLine(ex)
                Reply(ctx, 500, New JObject From {{"errors", ex.Message}})
            End Try
        Loop
    End Sub

    Private Sub Handle(ctx As HttpListenerContext)
        Dim rq = ctx.Request, strPath = rq.Url.AbsolutePath
        Dim strBody = New StreamReader(rq.InputStream, Encoding.UTF8).ReadToEnd()
        If rq.HttpMethod = "POST" AndAlso strPath = "/admin/oauth/access_token" Then Reply(ctx, 200, IssueToken(Web.HttpUtility.ParseQueryString(strBody))) : Return
        If rq.HttpMethod = "POST" AndAlso strPath = "/seed" Then Reply(ctx, 200, Seed(Parse(strBody))) : Return
        If Not Authorized(rq) Then Throw New ApiError(401, "[API] Invalid API key or access token (unrecognized login or wrong password)")
        Dim m = Regex.Match(strPath, "^/admin/api/\d{4}-\d{2}/(.+)\.json$")
        If Not m.Success Then Throw New ApiError(404, "Not Found")
        Dim astrSegs = m.Groups(1).Value.Split("/"c), lngId As Long
        If astrSegs.Length > 1 AndAlso Not Long.TryParse(astrSegs(1), lngId) Then Throw New ApiError(404, "Not Found")
        Dim joIn = If(strBody.Trim() = "", New JObject(), Parse(strBody))
        Dim strRoute = rq.HttpMethod & " " & astrSegs(0) & If(astrSegs.Length > 1, "/{id}", "") & If(astrSegs.Length > 2, "/" & astrSegs(2), "")
        Dim joOut As JObject, intStatus = If(rq.HttpMethod = "POST", 201, 200), strLink As String = Nothing
        Select Case strRoute
            Case "GET products"
                joOut = Wrap("products", ListProducts(rq.QueryString, rq.Url.GetLeftPart(UriPartial.Path), strLink))
            Case "POST products"
                ' Nothing in the product is required here, so one without a title is stored,
                ' whereas Shopify rejects such a product with 422 because title is required.
                joOut = Wrap("product", AddProduct(Body(joIn, "product")))
            Case "PUT products/{id}"
                joOut = Wrap("product", UpdateProduct(FindProduct(lngId), Body(joIn, "product")))
            Case "DELETE products/{id}"
                Products.Remove(FindProduct(lngId))
                joOut = New JObject()
            Case "GET variants/{id}"
                Dim joVariant = Products.SelectMany(Function(p) p("variants").OfType(Of JObject)).FirstOrDefault(Function(v) v.Value(Of Long)("id") = lngId)
                If joVariant Is Nothing Then Throw New ApiError(404, "Not Found")
                joOut = Wrap("variant", joVariant)
            Case "GET orders"
                joOut = Wrap("orders", ListOrders(rq.QueryString))
            Case "GET orders/{id}"
                joOut = Wrap("order", FindOrder(lngId))
            Case "PUT orders/{id}"
                ' Every field sent except id is merged into the stored order, line items and
                ' prices included, whereas Shopify updates only a limited set of order fields such
                ' as note, tags, email and shipping address.
                Dim joOrder = FindOrder(lngId), joChange = Body(joIn, "order")
                joChange.Remove("id")
                joOrder.Merge(joChange, New JsonMergeSettings With {.MergeArrayHandling = MergeArrayHandling.Replace})
                joOrder("updated_at") = Stamp()
                joOut = Wrap("order", joOrder)
            Case "POST orders/{id}/close"
                Dim joOrder = FindOrder(lngId)
                joOrder("closed_at") = Stamp()
                joOut = Wrap("order", joOrder)
                intStatus = 200
            Case "GET orders/{id}/transactions"
                FindOrder(lngId)
                joOut = Wrap("transactions", New JArray(Transactions.Where(Function(t) t.Value(Of Long)("order_id") = lngId)))
            Case "POST orders/{id}/transactions"
                joOut = Wrap("transaction", Capture(FindOrder(lngId), Body(joIn, "transaction")))
            Case "GET orders/{id}/fulfillment_orders"
                FindOrder(lngId)
                joOut = Wrap("fulfillment_orders", New JArray(FulfillmentOrders.Where(Function(fo) fo.Value(Of Long)("order_id") = lngId)))
            Case "POST fulfillments"
                joOut = Wrap("fulfillment", Fulfil(Body(joIn, "fulfillment")))
            Case Else
                Throw New ApiError(404, "Not Found")
        End Select
        Reply(ctx, intStatus, joOut, strLink)
    End Sub

    Private Sub Reply(ctx As HttpListenerContext, intStatus As Integer, joBody As JObject, Optional strLink As String = Nothing)
        ' No X-Shopify-Shop-Api-Call-Limit header is sent and no request is ever turned away with
        ' 429, while Shopify's REST Admin API reports its call limit in that header and throttles
        ' with 429.
        Dim abBody = Encoding.UTF8.GetBytes(joBody.ToString(Formatting.None))
        If strLink IsNot Nothing Then ctx.Response.AddHeader("Link", strLink)
        ctx.Response.StatusCode = intStatus
        ctx.Response.ContentType = "application/json; charset=utf-8"
        ctx.Response.ContentLength64 = abBody.Length
        ctx.Response.OutputStream.Write(abBody, 0, abBody.Length)
        ctx.Response.Close()
    End Sub

    ' Dates are kept as the text given, so offsets survive the round trip.
    Private Function Parse(strJson As String) As JObject
        Return JsonConvert.DeserializeObject(Of JObject)(strJson, New JsonSerializerSettings With {.DateParseHandling = DateParseHandling.None})
    End Function

    Private Function Wrap(strKey As String, jtValue As JToken) As JObject
        Return New JObject From {{strKey, jtValue.DeepClone()}}
    End Function

    Private Function Body(joIn As JObject, strKey As String) As JObject
        Dim joBody = TryCast(joIn(strKey), JObject)
        If joBody Is Nothing Then Throw New ApiError(400, "Required parameter missing or invalid: " & strKey)
        Return joBody
    End Function

    Private Function Stamp() As String
        Return DateTimeOffset.Now.ToString("yyyy-MM-ddTHH:mm:sszzz")
    End Function

    ' Keeps an id that is given (and moves the counter past it), else gives the next one.
    Private Function IdOf(jo As JObject) As Long
        Dim lngId = If(jo.Value(Of Long?)("id"), 0)
        If lngId = 0 Then
            LastId += 1
            lngId = LastId
        Else
            LastId = Math.Max(LastId, lngId)
        End If
        jo("id") = lngId
        Return lngId
    End Function

    Private Function Limit(q As NameValueCollection) As Integer
        Return Math.Min(250, Math.Max(1, CInt(If(q("limit"), "50"))))
    End Function

    Private Function Authorized(rq As HttpListenerRequest) As Boolean
        Dim strToken = rq.Headers("X-Shopify-Access-Token")
        If strToken IsNot Nothing Then Return strToken = AccessToken OrElse (Tokens.ContainsKey(strToken) AndAlso Tokens(strToken) > DateTime.UtcNow)
        Dim strAuth = If(rq.Headers("Authorization"), "")
        Try
            Return strAuth.StartsWith("Basic ") AndAlso Encoding.UTF8.GetString(Convert.FromBase64String(strAuth.Substring(6))) = ApiKey & ":" & ApiPassword
        Catch ex As FormatException
            Return False
        End Try
    End Function

    Private Function IssueToken(nvcForm As NameValueCollection) As JObject
        If nvcForm("grant_type") <> "client_credentials" Then Throw New ApiError(400, "unsupported_grant_type")
        If nvcForm("client_id") <> ApiKey OrElse nvcForm("client_secret") <> ApiPassword Then Throw New ApiError(401, "invalid_client")
        Dim strToken = "shpat_" & Guid.NewGuid().ToString("N")
        Tokens(strToken) = DateTime.UtcNow.AddSeconds(86399)
        Return New JObject From {{"access_token", strToken}, {"scope", "read_products,write_products,read_orders,write_orders,write_merchant_managed_fulfillment_orders"}, {"expires_in", 86399}}
    End Function

    Private Function Seed(joIn As JObject) As JObject
        Dim joOut As New JObject From {{"products", New JArray()}, {"orders", New JArray()}}
        For Each p As JObject In If(joIn("products"), New JArray())
            CType(joOut("products"), JArray).Add(AddProduct(p).DeepClone())
        Next
        For Each o As JObject In If(joIn("orders"), New JArray())
            CType(joOut("orders"), JArray).Add(AddOrder(o).DeepClone())
        Next
        Return joOut
    End Function

    ' ---- Products: variants and images live inside their product.
    Private Function FindProduct(lngId As Long) As JObject
        Dim joProduct = Products.FirstOrDefault(Function(p) p.Value(Of Long)("id") = lngId)
        If joProduct Is Nothing Then Throw New ApiError(404, "Not Found")
        Return joProduct
    End Function

    Private Function ListProducts(q As NameValueCollection, strUrl As String, ByRef strLink As String) As JArray
        ' Only limit and page_info are read; the filters Shopify takes on this list, such as ids,
        ' since_id, status and fields, are ignored here, so every product is paged through.
        Dim intLimit = Limit(q), lngAfter As Long
        If q("page_info") IsNot Nothing Then
            Dim m As Match = Nothing
            Try
                m = Regex.Match(Encoding.UTF8.GetString(Convert.FromBase64String(q("page_info"))), "^last_id:(\d+)$")
            Catch ex As FormatException
            End Try
            If m Is Nothing OrElse Not m.Success Then Throw New ApiError(400, "Invalid value for page_info.")
            lngAfter = CLng(m.Groups(1).Value)
        End If
        Dim lstAfter = Products.Where(Function(p) p.Value(Of Long)("id") > lngAfter).OrderBy(Function(p) p.Value(Of Long)("id")).ToList()
        Dim lstPage = lstAfter.Take(intLimit).ToList()
        If lstAfter.Count > intLimit Then
            Dim strCursor = Convert.ToBase64String(Encoding.UTF8.GetBytes("last_id:" & lstPage.Last()("id").ToString()))
            strLink = "<" & strUrl & "?limit=" & intLimit & "&page_info=" & Uri.EscapeDataString(strCursor) & ">; rel=""next"""
        End If
        Return New JArray(lstPage)
    End Function

    Private Function AddProduct(joProduct As JObject) As JObject
        Dim lngId = IdOf(joProduct)
        If joProduct("status") Is Nothing Then joProduct("status") = "active"
        If String.IsNullOrEmpty(joProduct.Value(Of String)("handle")) Then joProduct("handle") = Regex.Replace(If(joProduct.Value(Of String)("title"), "product-" & lngId).ToLowerInvariant(), "[^a-z0-9]+", "-").Trim("-"c)
        joProduct("created_at") = Stamp()
        joProduct("updated_at") = joProduct("created_at")
        SetChildren(joProduct, "variants", Nothing)
        SetChildren(joProduct, "images", Nothing)
        Products.Add(joProduct)
        Return joProduct
    End Function

    Private Function UpdateProduct(joProduct As JObject, joChange As JObject) As JObject
        joChange("id") = joProduct("id")
        SetChildren(joChange, "variants", joProduct("variants"))
        SetChildren(joChange, "images", joProduct("images"))
        joProduct.Merge(joChange, New JsonMergeSettings With {.MergeArrayHandling = MergeArrayHandling.Replace})
        joProduct("updated_at") = Stamp()
        Return joProduct
    End Function

    ' A sent array replaces the stored one: an element with a stored id keeps the fields it does not
    ' send, one with id 0 or none is new. An array not sent stays as stored.
    Private Sub SetChildren(joProduct As JObject, strKey As String, jaStored As JArray)
        Dim jaSent = TryCast(joProduct(strKey), JArray)
        If jaSent Is Nothing Then
            If jaStored Is Nothing Then joProduct(strKey) = New JArray()
            Return
        End If
        For Each joChild As JObject In jaSent
            Dim lngId = If(joChild.Value(Of Long?)("id"), 0)
            Dim joOld = If(jaStored, New JArray()).OfType(Of JObject).FirstOrDefault(Function(o) lngId <> 0 AndAlso o.Value(Of Long)("id") = lngId)
            If joOld IsNot Nothing Then
                For Each jpOld In joOld.Properties()
                    If joChild(jpOld.Name) Is Nothing Then joChild(jpOld.Name) = jpOld.Value.DeepClone()
                Next
            End If
            IdOf(joChild)
            joChild("product_id") = joProduct("id")
        Next
    End Sub

    ' ---- Orders
    Private Function FindOrder(lngId As Long) As JObject
        Dim joOrder = Orders.FirstOrDefault(Function(o) o.Value(Of Long)("id") = lngId)
        If joOrder Is Nothing Then Throw New ApiError(404, "Not Found")
        Return joOrder
    End Function

    ' Shopify's default status=open: neither closed nor cancelled. Ascending by id.
    Private Function ListOrders(q As NameValueCollection) As JArray
        ' The status query parameter is ignored, so closed and cancelled orders can't be listed
        ' even with status=any as Shopify allows, and no page_info or Link header is handled:
        ' beyond the limit, callers page with since_id.
        Dim lngSince = CLng(If(q("since_id"), "0"))
        Dim lstIds = If(q("ids"), "").Split({","c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(s) CLng(s)).ToList()
        Dim astrFields = If(q("fields"), "").Split({","c}, StringSplitOptions.RemoveEmptyEntries)
        Dim lstOrders = Orders.Where(Function(o) o.Value(Of Long)("id") > lngSince AndAlso
                                         (lstIds.Count = 0 OrElse lstIds.Contains(o.Value(Of Long)("id"))) AndAlso
                                         o.Value(Of String)("closed_at") Is Nothing AndAlso o.Value(Of String)("cancelled_at") Is Nothing).
                               OrderBy(Function(o) o.Value(Of Long)("id")).Take(Limit(q))
        If astrFields.Length = 0 Then Return New JArray(lstOrders)
        Return New JArray(lstOrders.Select(Function(o) New JObject(astrFields.Where(Function(f) o(f) IsNot Nothing).Select(Function(f) New JProperty(f, o(f))))))
    End Function

    Private Function AddOrder(joOrder As JObject) As JObject
        Dim jaTransactions = joOrder("transactions"), jaFulfillmentOrders = joOrder("fulfillment_orders")
        joOrder.Remove("transactions")
        joOrder.Remove("fulfillment_orders")
        Dim lngId = IdOf(joOrder)
        If joOrder("order_number") Is Nothing Then joOrder("order_number") = 1000 + Orders.Count + 1
        If joOrder("name") Is Nothing Then joOrder("name") = "#" & joOrder("order_number").ToString()
        If joOrder("tags") Is Nothing Then joOrder("tags") = ""
        If joOrder("created_at") Is Nothing Then joOrder("created_at") = Stamp()
        If joOrder("fulfillments") Is Nothing Then joOrder("fulfillments") = New JArray()
        If joOrder("line_items") Is Nothing Then joOrder("line_items") = New JArray()
        For Each joLine As JObject In joOrder("line_items")
            IdOf(joLine)
            If joLine("fulfillable_quantity") Is Nothing Then joLine("fulfillable_quantity") = joLine.Value(Of Integer)("quantity")
        Next
        Orders.Add(joOrder)
        For Each joTransaction As JObject In If(jaTransactions, New JArray())
            IdOf(joTransaction)
            joTransaction("order_id") = lngId
            If joTransaction("status") Is Nothing Then joTransaction("status") = "success"
            Transactions.Add(joTransaction)
        Next
        If jaFulfillmentOrders Is Nothing Then jaFulfillmentOrders = New JArray(NewFulfillmentOrder(joOrder))
        For Each joFo As JObject In jaFulfillmentOrders
            Dim lngFoId = IdOf(joFo)
            joFo("order_id") = lngId
            If joFo("status") Is Nothing Then joFo("status") = "open"
            For Each joFoLine As JObject In If(joFo("line_items"), New JArray())
                IdOf(joFoLine)
                joFoLine("fulfillment_order_id") = lngFoId
                If joFoLine("fulfillable_quantity") Is Nothing Then joFoLine("fulfillable_quantity") = joFoLine.Value(Of Integer)("quantity")
            Next
            FulfillmentOrders.Add(joFo)
        Next
        Return joOrder
    End Function

    ' One open fulfillment order for the order's lines still to fulfil, shipped to its shipping address.
    Private Function NewFulfillmentOrder(joOrder As JObject) As JObject
        Dim joFo As New JObject From {{"shop_id", 1}, {"assigned_location_id", 1}, {"status", "open"}, {"request_status", "unsubmitted"},
            {"supported_actions", New JArray("create_fulfillment")}, {"delivery_method", New JObject From {{"id", IdOf(New JObject())}, {"method_type", "shipping"}}}}
        IdOf(joFo)
        If TypeOf joOrder("shipping_address") Is JObject Then
            Dim joDestination = CType(joOrder("shipping_address").DeepClone(), JObject)
            IdOf(joDestination)
            joDestination("email") = joOrder("email")
            joFo("destination") = joDestination
        End If
        joFo("line_items") = New JArray(joOrder("line_items").Where(Function(li) li.Value(Of Integer)("fulfillable_quantity") > 0).
            Select(Function(li) New JObject From {{"shop_id", 1}, {"line_item_id", li("id")}, {"variant_id", li("variant_id")}, {"quantity", li("fulfillable_quantity")}}))
        Return joFo
    End Function

    ' A capture of (part of) an authorization of the order; amount defaults to what is left of it.
    Private Function Capture(joOrder As JObject, joIn As JObject) As JObject
        ' Only kind capture is accepted and anything else gets 422, whereas Shopify's transaction
        ' endpoint also creates other kinds, such as void.
        If joIn.Value(Of String)("kind") <> "capture" Then Throw New ApiError(422, "Only capture transactions can be created.")
        Dim lngOrderId = joOrder.Value(Of Long)("id"), lngParent = If(joIn.Value(Of Long?)("parent_id"), 0)
        Dim lstAuth = Transactions.Where(Function(t) t.Value(Of Long)("order_id") = lngOrderId AndAlso t.Value(Of String)("kind") = "authorization" AndAlso t.Value(Of String)("status") = "success").ToList()
        Dim joAuth = If(lngParent = 0 AndAlso lstAuth.Count = 1, lstAuth(0), lstAuth.FirstOrDefault(Function(t) t.Value(Of Long)("id") = lngParent))
        If joAuth Is Nothing Then Throw New ApiError(422, "parent_id must be a successful authorization of this order.")
        Dim decLeft = joAuth.Value(Of Decimal)("amount") - Transactions.Where(Function(t) t.Value(Of Long?)("parent_id") = joAuth.Value(Of Long)("id") AndAlso t.Value(Of String)("kind") = "capture").Sum(Function(t) t.Value(Of Decimal)("amount"))
        Dim decAmount = If(joIn.Value(Of Decimal?)("amount"), decLeft)
        If decAmount <= 0 Then Throw New ApiError(422, "Amount must be greater than zero.")
        If decAmount > decLeft Then Throw New ApiError(422, "Amount is greater than the authorized amount left to capture (" & decLeft.ToString("0.00", Globalization.CultureInfo.InvariantCulture) & ").")
        Dim joCapture As New JObject From {{"order_id", lngOrderId}, {"kind", "capture"}, {"status", "success"},
            {"amount", decAmount.ToString("0.00", Globalization.CultureInfo.InvariantCulture)}, {"currency", If(joIn("currency"), joAuth("currency"))},
            {"parent_id", joAuth("id")}, {"gateway", joAuth("gateway")}, {"authorization", joAuth("authorization")}, {"test", joAuth("test")}, {"created_at", Stamp()}}
        IdOf(joCapture)
        Transactions.Add(joCapture)
        Dim decPaid = Transactions.Where(Function(t) t.Value(Of Long)("order_id") = lngOrderId AndAlso {"capture", "sale"}.Contains(t.Value(Of String)("kind")) AndAlso t.Value(Of String)("status") = "success").Sum(Function(t) t.Value(Of Decimal)("amount"))
        joOrder("financial_status") = If(decPaid >= If(joOrder.Value(Of Decimal?)("total_price"), 0D), "paid", "partially_paid")
        Return joCapture
    End Function

    ' Fulfils the given quantities of fulfillment-order lines (lines with quantity 0 are left out;
    ' without a line list, all that is left). Everything is checked before anything is changed.
    Private Function Fulfil(joIn As JObject) As JObject
        ' tracking_info is ignored: the fulfillment built below carries no tracking number,
        ' company or URL, unlike Shopify, which stores and returns them.
        Dim jaGroups = TryCast(joIn("line_items_by_fulfillment_order"), JArray)
        If jaGroups Is Nothing OrElse jaGroups.Count = 0 Then Throw New ApiError(400, "Required parameter missing or invalid: line_items_by_fulfillment_order")
        Dim lstWork As New List(Of Tuple(Of JObject, JObject, Integer)), joOrder As JObject = Nothing
        For Each joGroup As JObject In jaGroups
            Dim lngFoId = joGroup.Value(Of Long)("fulfillment_order_id")
            Dim joFo = FulfillmentOrders.FirstOrDefault(Function(fo) fo.Value(Of Long)("id") = lngFoId)
            If joFo Is Nothing Then Throw New ApiError(422, "Fulfillment order " & lngFoId & " does not exist.")
            If joFo.Value(Of String)("status") = "closed" OrElse joFo.Value(Of String)("status") = "cancelled" Then Throw New ApiError(422, "Fulfillment order " & lngFoId & " has an unfulfillable status= " & joFo.Value(Of String)("status") & ".")
            Dim joFoOrder = FindOrder(joFo.Value(Of Long)("order_id"))
            If joOrder IsNot Nothing AndAlso joOrder IsNot joFoOrder Then Throw New ApiError(422, "All fulfillment orders must belong to the same order.")
            joOrder = joFoOrder
            For Each joLine As JObject In If(joGroup("fulfillment_order_line_items"), joFo("line_items"))
                Dim lngLineId = joLine.Value(Of Long)("id")
                Dim joFoLine = joFo("line_items").OfType(Of JObject).FirstOrDefault(Function(l) l.Value(Of Long)("id") = lngLineId)
                If joFoLine Is Nothing Then Throw New ApiError(422, "Fulfillment order line item " & lngLineId & " does not belong to fulfillment order " & lngFoId & ".")
                Dim intQty = If(joGroup("fulfillment_order_line_items") Is Nothing, joFoLine.Value(Of Integer)("fulfillable_quantity"), joLine.Value(Of Integer)("quantity"))
                If intQty < 0 OrElse intQty > joFoLine.Value(Of Integer)("fulfillable_quantity") Then Throw New ApiError(422, "Invalid quantity " & intQty & " for fulfillment order line item " & lngLineId & ".")
                If intQty > 0 Then lstWork.Add(Tuple.Create(joFo, joFoLine, intQty))
            Next
        Next
        If lstWork.Count = 0 Then Throw New ApiError(422, "There are no line items to fulfill.")
        Dim jaLines As New JArray()
        For Each tWork In lstWork
            Dim joFoLine = tWork.Item2, intQty = tWork.Item3
            joFoLine("fulfillable_quantity") = joFoLine.Value(Of Integer)("fulfillable_quantity") - intQty
            joFoLine("quantity") = joFoLine("fulfillable_quantity")
            tWork.Item1("status") = If(tWork.Item1("line_items").All(Function(l) l.Value(Of Integer)("fulfillable_quantity") = 0), "closed", "in_progress")
            Dim joLine = joOrder("line_items").OfType(Of JObject).FirstOrDefault(Function(l) l.Value(Of Long)("id") = joFoLine.Value(Of Long)("line_item_id"))
            If joLine Is Nothing Then Continue For
            joLine("fulfillable_quantity") = joLine.Value(Of Integer)("fulfillable_quantity") - intQty
            joLine("fulfillment_status") = If(joLine.Value(Of Integer)("fulfillable_quantity") = 0, "fulfilled", "partial")
            Dim joSent = CType(joLine.DeepClone(), JObject)
            joSent("quantity") = intQty
            jaLines.Add(joSent)
        Next
        Dim joFulfillment As New JObject From {{"order_id", joOrder("id")}, {"status", "success"}, {"created_at", Stamp()},
            {"location_id", lstWork(0).Item1("assigned_location_id")}, {"notify_customer", If(joIn("notify_customer"), False)}, {"line_items", jaLines}}
        IdOf(joFulfillment)
        CType(joOrder("fulfillments"), JArray).Add(joFulfillment.DeepClone())
        joOrder("fulfillment_status") = If(joOrder("line_items").All(Function(l) l.Value(Of Integer)("fulfillable_quantity") = 0), "fulfilled", "partial")
        Return joFulfillment
    End Function

End Module
