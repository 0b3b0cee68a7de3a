' Exposes a client for the Shopify Admin REST API at version 2021-10, built on one
' ShopifyRequestor that holds the store URL, credentials, authorization method and rate limit,
' which the connection properties here read and write. Each API method builds an endpoint path
' relative to the store and passes it to one of the requestor's ProcessGet, ProcessGetNav,
' ProcessPost, ProcessPut or ProcessDelete calls. Small private classes mirror the JSON envelopes
' so Newtonsoft.Json can map the "products", "order", "transaction" and similar keys. Products are
' paged by the next endpoint the requestor reports, while orders are paged by since_id, using the
' highest ID seen so far and OrderDownloadBatchSize as the limit. The Async region repeats the
' product and order calls with the requestor's awaitable methods and the same endpoints.
Imports Newtonsoft.Json

Namespace ApiVersion2021_10
Public Class ShopifyApi
    ''' <summary>
    ''' Handed to whichever ShopifyRequestor constructor runs and returned unchanged by ApiVersion,
    ''' so an instance cannot be moved to another API version after construction.
    ''' </summary>
    Private Const API_VERSION As String = "2021-10"

    ''' <summary>
    ''' Created once in each constructor and never replaced; the property setters below write into
    ''' it rather than into fields of this class.
    ''' </summary>
    Private ReadOnly m_rRequestor As ShopifyRequestor

    Public Property ApiUrl As String
        Get
            Return m_rRequestor.ApiUri
        End Get
        Set(value As String)
            m_rRequestor.ApiUri = value
        End Set
    End Property

    Public Property ApiKey As String
        Get
            Return m_rRequestor.ApiKey
        End Get
        Set(value As String)
            m_rRequestor.ApiKey = value
        End Set
    End Property

    Public Property ApiPassword As String
        Get
            Return m_rRequestor.ApiPassword
        End Get
        Set(value As String)
            m_rRequestor.ApiPassword = value
        End Set
    End Property

    Public Property ApiAccessToken As String
        Get
            Return m_rRequestor.ApiAccessToken
        End Get
        Set(value As String)
            m_rRequestor.ApiAccessToken = value
        End Set
    End Property

    ''' <summary>
    ''' Reads and writes the requestor's AuthData, the structured ShopifyAuthData, as opposed to the
    ''' plain token string of ApiAccessToken.
    ''' </summary>
    Public Property ApiAccessTokenObject As ShopifyAuthData
        Get
            Return m_rRequestor.AuthData
        End Get
        Set(value As ShopifyAuthData)
            m_rRequestor.AuthData = value
        End Set
    End Property

    Public Property AuthMethod As AuthorizationMethod
        Get
            Return m_rRequestor.AuthMethod
        End Get
        Set(value As AuthorizationMethod)
            m_rRequestor.AuthMethod = value
        End Set
    End Property

    Public Property ApiRateLimit As TimeSpan
        Get
            Return m_rRequestor.ApiRateLimit
        End Get
        Set(value As TimeSpan)
            m_rRequestor.ApiRateLimit = value
        End Set
    End Property

    Public ReadOnly Property ApiVersion As String
        Get
            Return API_VERSION
        End Get
    End Property

    ''' <summary>
    ''' The default equals the upper bound that the setter enforces, so the first order request asks
    ''' for 250 orders unless changed.
    ''' </summary>
    Private m_intOrderDownloadBatchSize As Integer = 250

    Public Property OrderDownloadBatchSize As Integer
        Get
            Return m_intOrderDownloadBatchSize
        End Get
        Set(ByVal value As Integer)
            ' Clamps the value into the range 1 to 250 instead of rejecting it: 0 becomes 1, 500
            ' becomes 250, and 100 is kept.
            m_intOrderDownloadBatchSize = Math.Min(250, Math.Max(1, value))
        End Set
    End Property

    ''' <summary>
    ''' Only the API version is given here; the URL, credentials and AuthMethod are left to the
    ''' properties.
    ''' </summary>
    Public Sub New()
        m_rRequestor = New ShopifyRequestor(API_VERSION)
    End Sub

    ''' <summary>
    ''' Supplies the URL and an access token; the key and password are not passed.
    ''' </summary>
    Public Sub New(strApiUrl As String, strApiAccessToken As String)
        m_rRequestor = New ShopifyRequestor(strApiUrl, API_VERSION, strApiAccessToken)
    End Sub

    ''' <summary>
    ''' Supplies the URL with a key and password instead of a token.
    ''' </summary>
    Public Sub New(strApiUrl As String, strApiKey As String, strApiPassword As String)
        m_rRequestor = New ShopifyRequestor(strApiUrl, API_VERSION, strApiKey, strApiPassword)
    End Sub

    ''' <summary>
    ''' Passes every credential plus an explicit AuthMethod.
    ''' </summary>
    Public Sub New(strApiUrl As String, strApiKey As String, strApiPassword As String, strApiAccessToken As String, amAuthMethod As AuthorizationMethod)
        m_rRequestor = New ShopifyRequestor(strApiUrl, API_VERSION, strApiKey, strApiPassword, strApiAccessToken, amAuthMethod)
    End Sub

#Region " Products "

    ''' <summary>
    ''' Envelope for a product list page; the list starts empty, so a response without the
    ''' "products" key adds nothing to the result.
    ''' </summary>
    Private Class DownloadProductsModel
        <JsonProperty("products")>
        Public Property Products As List(Of ShopifyProduct) = New List(Of ShopifyProduct)
    End Class

    ''' <summary>
    ''' Serves as the request body for POST and PUT and also as the parsed response, so Product
    ''' afterwards holds the store's copy rather than the argument.
    ''' </summary>
    Private Class UploadProductModel
        <JsonProperty("product")>
        Public Property Product As ShopifyProduct

        Public Sub New(spProduct As ShopifyProduct)
            Me.Product = spProduct
        End Sub
    End Class

    ''' <summary>
    ''' Envelope for the single "variant" object returned by the variants endpoint.
    ''' </summary>
    Private Class DownloadProductVariantModel
        <JsonProperty("variant")>
        Public Property VariantData As ShopifyProductVariant
    End Class

    ''' <summary>
    ''' Downloading all Products from Shopify Client Store
    ''' </summary>
    ''' <returns>List of ShopifyProduct objects</returns>
    Public Function DownloadProducts() As List(Of ShopifyProduct)
        Dim lstProducts As New List(Of ShopifyProduct)
        Dim strGetEndpoint As String = "products.json"
        ' Pages follow the next link that the store returns, until there is none.
        Do
            Dim rResult = m_rRequestor.ProcessGetNav(Of DownloadProductsModel)(strGetEndpoint)
            ' Each page is appended in the order received; Value is the parsed envelope and
            ' NextEndpoint the path of the following page.
            lstProducts.AddRange(rResult.Value.Products)
            strGetEndpoint = rResult.NextEndpoint
        Loop While Not String.IsNullOrEmpty(strGetEndpoint)
        Return lstProducts
    End Function

    ''' <summary>
    ''' Downloading product variant product data
    ''' </summary>
    Public Function DownloadProductVariant(lngVariantID As Long) As ShopifyProductVariant
        ' The variant ID goes into the path, and only the object inside the "variant" key is
        ' returned.
        Return m_rRequestor.ProcessGet(Of DownloadProductVariantModel)("variants/" & lngVariantID & ".json").VariantData
    End Function

    ''' <summary>
    ''' Uploading product
    ''' </summary>
    ''' <returns>Uploaded product ID</returns>
    Public Function UploadProduct(spProduct As ShopifyProduct) As Long
        ' Returns the ID from the response envelope, which is where the store-assigned ID of the
        ' new product appears.
        Return m_rRequestor.ProcessPost(Of UploadProductModel)("products.json", New UploadProductModel(spProduct)).Product.ID
    End Function

    ''' <summary>
    ''' Updating product
    ''' </summary>
    ''' <returns>Updated product ID</returns>
    Public Function UpdateProduct(spProduct As ShopifyProduct) As Long
        ' The path is built from spProduct.ID, so the product passed in must already carry the ID
        ' of the product being updated.
        Return m_rRequestor.ProcessPut(Of UploadProductModel)("products/" & spProduct.ID & ".json", New UploadProductModel(spProduct)).Product.ID
    End Function

    ''' <summary>
    ''' Deleting product by ID
    ''' </summary>
    Public Sub DeleteProduct(lngProductID As Long)
        ' No response body is parsed; the request result is not used.
        m_rRequestor.ProcessDelete("products/" & lngProductID & ".json")
    End Sub

#End Region

#Region " Orders "

    ''' <summary>
    ''' Envelope for full order lists, both the since_id pages and the ids= lookups.
    ''' </summary>
    Private Class DownloadOrdersModel
        <JsonProperty("orders")>
        Public Property Orders As List(Of ShopifyOrder) = New List(Of ShopifyOrder)
    End Class

    ''' <summary>
    ''' Envelope for a single order, also used to parse the response of SetOrderTags.
    ''' </summary>
    Private Class DownloadOrderModel
        <JsonProperty("order")>
        Public Property Order As ShopifyOrder
    End Class

    Private Class DownloadOrderTransactionsModel
        <JsonProperty("transactions")>
        Public Property Transactions As List(Of ShopifyOrderTransaction)
    End Class

    ''' <summary>
    ''' Wraps one transaction under the "transaction" key for the POST body and its response.
    ''' </summary>
    Private Class UploadOrderTransactionsModel
        <JsonProperty("transaction")>
        Public Property Transaction As ShopifyOrderTransaction

        Public Sub New(sotTransaction As ShopifyOrderTransaction)
            Transaction = sotTransaction
        End Sub
    End Class

    Private Class DownloadOrderFulfillmentsModel
        <JsonProperty("fulfillments")>
        Public Property Fulfillments As List(Of ShopifyOrderFulfillment) = New List(Of ShopifyOrderFulfillment)
    End Class

    ''' <summary>
    ''' Wraps one fulfillment under the "fulfillment" key for the POST body and its response.
    ''' </summary>
    Private Class UploadOrderFulfillmentModel
        <JsonProperty("fulfillment")>
        Public Property Fulfillment As ShopifyOrderFulfillment

        Public Sub New(sfFulfillment As ShopifyOrderFulfillment)
            Fulfillment = sfFulfillment
        End Sub
    End Class

    ''' <summary>
    ''' PUT body for SetOrderTags, so only the order's id and tags are sent.
    ''' </summary>
    Private Class OrderTagsModel
        <JsonProperty("order")>
        Public Property Order As OrderTagsOrderModel
    End Class

    ''' <summary>
    ''' Parses the reduced listing requested with fields=id,tags, which lets
    ''' DownloadOrdersWithoutTag scan orders without fetching their full data.
    ''' </summary>
    Private Class OrdersTagsModel
        <JsonProperty("orders")>
        Public Property Orders As List(Of OrderTagsOrderModel) = New List(Of OrderTagsOrderModel)
    End Class

    ''' <summary>
    ''' Shared by the tag listing and the tag update body; it carries just the two fields those
    ''' requests need.
    ''' </summary>
    Private Class OrderTagsOrderModel
        <JsonProperty("id")>
        Public Property ID As Long
        <JsonProperty("tags")>
        Public Property Tags As String
    End Class

    ''' <summary>
    ''' Downloading orders without given tag
    ''' </summary>
    ''' <param name="strTag">Tag which must be absent</param>
    ''' <param name="lngLastOrderID">Last downloaded order ID</param>
    Public Function DownloadOrdersWithoutTag(strTag As String, Optional lngLastOrderID As Long? = Nothing) As List(Of ShopifyOrder)
        ' Works in two phases: first it scans id and tags for every order after lngLastOrderID and
        ' keeps the IDs lacking strTag, then it fetches those orders in full.
        Dim t_lstDownloadedOrders = New List(Of ShopifyOrder)

        ' A missing lngLastOrderID becomes 0, so the scan starts from the first page of orders.
        Dim lngMaxOrderID As Long = lngLastOrderID.GetValueOrDefault
        ' A queue keeps the matching IDs in scan order so the second phase can take them off in
        ' groups.
        Dim lstWithoutTagIDs = New Queue(Of Long)
        ' Pages by since_id: each request asks for up to OrderDownloadBatchSize orders with an ID
        ' above the highest one seen so far. An empty page ends the scan.
        Dim lstOrderIDs = m_rRequestor.ProcessGet(Of OrdersTagsModel)("orders.json?since_id=" & lngMaxOrderID & "&limit=" & m_intOrderDownloadBatchSize & "&fields=id,tags").Orders
        Do While lstOrderIDs.Count <> 0
            For Each ordInfo As OrderTagsOrderModel In lstOrderIDs
                Dim tagFound As Boolean = False

                ' Tags are split on comma plus space exactly: "VIP, synced" yields "VIP" and
                ' "synced", while "VIP,synced" stays one token and would not match "synced".
                Dim tags As String() = ordInfo.Tags.Split(New String() {", "}, StringSplitOptions.RemoveEmptyEntries)
                For Each tag In tags
                    ' The comparison ignores case, so a stored tag "Synced" counts as present when
                    ' strTag is "synced".
                    If String.Equals(tag, strTag, StringComparison.OrdinalIgnoreCase) Then
                        tagFound = True
                        Exit For
                    End If
                Next

                If Not tagFound Then
                    lstWithoutTagIDs.Enqueue(ordInfo.ID)
                End If
            Next

            ' The next since_id is the highest ID on this page, not the last one listed; for IDs
            ' 101, 105, 103 the next request uses since_id 105.
            For Each oiOrderInfo In lstOrderIDs
                If oiOrderInfo.ID > lngMaxOrderID Then lngMaxOrderID = oiOrderInfo.ID
            Next
            lstOrderIDs = m_rRequestor.ProcessGet(Of OrdersTagsModel)("orders.json?since_id=" & lngMaxOrderID & "&limit=" & m_intOrderDownloadBatchSize & "&fields=id,tags").Orders
        Loop

        ' Second phase: full orders are requested by explicit ID lists until the queue is empty.
        Do While lstWithoutTagIDs.Count <> 0
            Dim lngOrderIDs As New List(Of Long)

            ' Takes at most 10 IDs per request; 23 queued IDs give groups of 10, 10 and 3, so
            ' three requests.
            Do While lstWithoutTagIDs.Count <> 0 AndAlso lngOrderIDs.Count < 10
                lngOrderIDs.Add(lstWithoutTagIDs.Dequeue)
            Loop

            ' The IDs are joined with commas into the ids parameter, and the orders are appended
            ' in the order the response lists them.
            Dim t_lstDownloadedOrdersPortion = m_rRequestor.ProcessGet(Of DownloadOrdersModel)("orders.json?ids=" & String.Join(",", lngOrderIDs.ToArray)).Orders
            t_lstDownloadedOrders.AddRange(t_lstDownloadedOrdersPortion)
        Loop

        Return t_lstDownloadedOrders
    End Function

    ''' <summary>
    ''' Downloading all Orders from Shopify Client Store
    ''' </summary>
    ''' <returns>Full list of Shopify Orders data</returns>
    Public Function DownloadOrders() As List(Of ShopifyOrder)
        Dim t_lstDownloadedOrders = New List(Of ShopifyOrder)

        Dim lngMaxOrderID As Long
        ' The first page is requested with since_id 0, lngMaxOrderID still being 0. Later pages
        ' ask only for IDs above the highest ID collected so far.
        Dim lstOrders = m_rRequestor.ProcessGet(Of DownloadOrdersModel)("orders.json?since_id=" & lngMaxOrderID & "&limit=" & m_intOrderDownloadBatchSize).Orders
        ' An empty page ends paging; each non-empty page is appended in full before the highest ID
        ' is taken from it.
        Do While lstOrders.Count <> 0
            Dim t_lstDownloadedOrdersPortion = lstOrders
            t_lstDownloadedOrders.AddRange(t_lstDownloadedOrdersPortion)

            ' Tracking the maximum keeps paging correct however the page is sorted; IDs 7, 12, 9
            ' set the next since_id to 12.
            For Each oiOrderInfo In lstOrders
                If oiOrderInfo.ID > lngMaxOrderID Then lngMaxOrderID = oiOrderInfo.ID
            Next

            lstOrders = m_rRequestor.ProcessGet(Of DownloadOrdersModel)("orders.json?since_id=" & lngMaxOrderID & "&limit=" & m_intOrderDownloadBatchSize).Orders
        Loop

        Return t_lstDownloadedOrders
    End Function

    ''' <summary>
    ''' Downloading all Orders newer than the given order ID from Shopify Client Store
    ''' </summary>
    ''' <returns>Full list of Shopify Orders data</returns>
    Public Function DownloadNewOrders(lngLastOrderID As Long) As List(Of ShopifyOrder)
        Dim t_lstDownloadedOrders = New List(Of ShopifyOrder)

        Dim lstOrders As List(Of ShopifyOrder)
        ' Do...Loop While makes at least one request; the final empty page is appended too, adding
        ' nothing, before the loop ends.
        Do
            lstOrders = m_rRequestor.ProcessGet(Of DownloadOrdersModel)("orders.json?since_id=" & lngLastOrderID & "&limit=" & m_intOrderDownloadBatchSize).Orders
            t_lstDownloadedOrders.AddRange(lstOrders)

            For Each oiOrderInfo In lstOrders
                ' lngLastOrderID is passed ByVal, so advancing it here does not change the
                ' caller's variable.
                If oiOrderInfo.ID > lngLastOrderID Then lngLastOrderID = oiOrderInfo.ID
            Next
        Loop While lstOrders.Count <> 0

        Return t_lstDownloadedOrders
    End Function

    ''' <summary>
    ''' Downloading order by order ID
    ''' </summary>
    ''' <param name="lngOrderID">Shopify Order ID</param>
    ''' <returns>Shopify order</returns>
    Public Function DownloadOrder(lngOrderID As Long) As ShopifyOrder
        ' Returns only the object inside the "order" key.
        Return m_rRequestor.ProcessGet(Of DownloadOrderModel)("orders/" & lngOrderID & ".json").Order
    End Function

    ''' <summary>
    ''' Closing specified order
    ''' </summary>
    ''' <param name="lngOrderID">Shopify Order ID</param>
    Public Sub CloseOrder(lngOrderID As Long)
        ' Posts an empty object as the body; the parsed response is discarded.
        m_rRequestor.ProcessPost(Of Object)("orders/" & lngOrderID & "/close.json", New Object)
    End Sub

    ''' <summary>
    ''' Reopening specified order
    ''' </summary>
    ''' <param name="lngOrderID">Shopify Order ID</param>
    Public Sub ReopenOrder(lngOrderID As Long)
        ' Same pattern as CloseOrder, against the open endpoint.
        m_rRequestor.ProcessPost(Of Object)("orders/" & lngOrderID & "/open.json", New Object)
    End Sub

    ''' <summary>
    ''' Cancelling specified order
    ''' </summary>
    ''' <param name="lngOrderID">Shopify Order ID</param>
    Public Sub CancelOrder(lngOrderID As Long)
        ' Same pattern as CloseOrder, against the cancel endpoint.
        m_rRequestor.ProcessPost(Of Object)("orders/" & lngOrderID & "/cancel.json", New Object)
    End Sub

    ''' <summary>
    ''' Setting manual tags for specified order
    ''' </summary>
    ''' <param name="lngOrderID">Shopify Order ID</param>
    ''' <param name="strTags">Tags for order</param>
    Public Function SetOrderTags(lngOrderID As Long, strTags As String) As ShopifyOrder
        ' The body is {"order":{"id":...,"tags":...}}, sending strTags as a single string exactly
        ' as given.
        Dim otmTagsModel As New OrderTagsModel With {.Order = New OrderTagsOrderModel With {.ID = lngOrderID, .Tags = strTags}}
        ' The response is parsed as DownloadOrderModel rather than OrderTagsModel, so the caller
        ' receives the full returned order.
        Return m_rRequestor.ProcessPut(Of DownloadOrderModel)("orders/" & lngOrderID & ".json", otmTagsModel).Order
    End Function

    ''' <summary>
    ''' Downloading order financial transactions
    ''' </summary>
    ''' <param name="lngOrderID">Order ID</param>
    Public Function DownloadOrderTransactions(lngOrderID As Long) As List(Of ShopifyOrderTransaction)
        ' Returns the list inside the "transactions" key; this model sets no default list, unlike
        ' the other list envelopes.
        Return m_rRequestor.ProcessGet(Of DownloadOrderTransactionsModel)("orders/" & lngOrderID & "/transactions.json").Transactions
    End Function

    ''' <summary>
    ''' Uploading order financial transaction
    ''' </summary>
    ''' <param name="lngOrderID">Order ID</param>
    Public Function UploadOrderTransaction(lngOrderID As Long, sotTransaction As ShopifyOrderTransaction) As Long
        ' ID is nullable; .Value throws InvalidOperationException if the returned transaction
        ' carries no ID.
        Return m_rRequestor.ProcessPost(Of UploadOrderTransactionsModel)("orders/" & lngOrderID & "/transactions.json", New UploadOrderTransactionsModel(sotTransaction)).Transaction.ID.Value
    End Function

    ''' <summary>
    ''' Downloading order fulfillments
    ''' </summary>
    Public Function DownloadOrderFulfillments(lngOrderID As Long) As List(Of ShopifyOrderFulfillment)
        ' Returns the list inside the "fulfillments" key, empty by default when that key is
        ' absent.
        Return m_rRequestor.ProcessGet(Of DownloadOrderFulfillmentsModel)("orders/" & lngOrderID & "/fulfillments.json").Fulfillments
    End Function

    ''' <summary>
    ''' Uploading order fulfillment
    ''' </summary>
    Public Function UploadOrderFulfillment(lngOrderID As Long, sfFulfillment As ShopifyOrderFulfillment) As Long
        ' As with transactions, .Value throws if the returned fulfillment has no ID.
        Return m_rRequestor.ProcessPost(Of UploadOrderFulfillmentModel)("orders/" & lngOrderID & "/fulfillments.json", New UploadOrderFulfillmentModel(sfFulfillment)).Fulfillment.ID.Value
    End Function

#End Region

#Region " Async "

#Region " Products "

    '*** DownloadProducts
    Public Async Function DownloadProductsAsync() As Threading.Tasks.Task(Of List(Of ShopifyProduct))
        ' Same paging as DownloadProducts, following NextEndpoint until it is null or empty, with
        ' each page awaited in turn.
        Dim lstProducts As New List(Of ShopifyProduct)
        Dim strGetEndpoint As String = "products.json"
        Do
            Dim rResult = Await m_rRequestor.ProcessGetNavAsync(Of DownloadProductsModel)(strGetEndpoint)
            lstProducts.AddRange(rResult.Value.Products)
            strGetEndpoint = rResult.NextEndpoint
        Loop While Not String.IsNullOrEmpty(strGetEndpoint)
        Return lstProducts
    End Function
    '*** End of DownloadProducts
    '*** DownloadProductVariant
    Public Async Function DownloadProductVariantAsync(lngVariantID As Long) As Threading.Tasks.Task(Of ShopifyProductVariant)
        ' Same endpoint as DownloadProductVariant; only the "variant" content is returned.
        Dim tplsRet = Await m_rRequestor.ProcessGetAsync(Of DownloadProductVariantModel)("variants/" & lngVariantID & ".json")
        Return tplsRet.VariantData
    End Function
    '*** End of DownloadProductVariant
    '*** UploadProduct
    Public Async Function UploadProductAsync(spProduct As ShopifyProduct) As Threading.Tasks.Task(Of Long)
        ' Same as UploadProduct: the ID is read from the response envelope.
        Dim tplsRet = Await m_rRequestor.ProcessPostAsync(Of UploadProductModel)("products.json", New UploadProductModel(spProduct))
        Return tplsRet.Product.ID
    End Function
    '*** End of UploadProduct
    '*** UpdateProduct
    Public Async Function UpdateProductAsync(spProduct As ShopifyProduct) As Threading.Tasks.Task(Of Long)
        ' As in UpdateProduct, the path uses spProduct.ID, so the product must already carry its
        ' ID.
        Dim tplsRet = Await m_rRequestor.ProcessPutAsync(Of UploadProductModel)("products/" & spProduct.ID & ".json", New UploadProductModel(spProduct))
        Return tplsRet.Product.ID
    End Function
    '*** End of UpdateProduct
    '*** DeleteProduct
    Public Async Function DeleteProductAsync(lngProductID As Long) As Threading.Tasks.Task
        ' Completes when the delete request does; nothing from the response is returned.
        Await m_rRequestor.ProcessDeleteAsync("products/" & lngProductID & ".json")
    End Function
    '*** End of DeleteProduct
#End Region

#Region " Orders "

    '*** DownloadOrders
    Public Async Function DownloadOrdersAsync() As Threading.Tasks.Task(Of List(Of ShopifyOrder))
        Dim t_lstDownloadedOrders = New List(Of ShopifyOrder)

        ' The first page uses a literal since_id of 0, which matches lngMaxOrderID's starting
        ' value of 0 in the loop below.
        Dim tplsRet = Await m_rRequestor.ProcessGetAsync(Of DownloadOrdersModel)("orders.json?since_id=0&limit=" & m_intOrderDownloadBatchSize)
        Dim lstOrders = tplsRet.Orders
        Dim lngMaxOrderID As Long
        ' Same paging as DownloadOrders: append the page, move since_id to its highest ID, request
        ' again until a page is empty.
        Do While lstOrders.Count <> 0
            Dim t_lstDownloadedOrdersPortion = lstOrders
            t_lstDownloadedOrders.AddRange(t_lstDownloadedOrdersPortion)

            For Each oiOrderInfo In lstOrders
                If oiOrderInfo.ID > lngMaxOrderID Then lngMaxOrderID = oiOrderInfo.ID
            Next

            tplsRet = Await m_rRequestor.ProcessGetAsync(Of DownloadOrdersModel)("orders.json?since_id=" & lngMaxOrderID & "&limit=" & m_intOrderDownloadBatchSize)
            lstOrders = tplsRet.Orders
        Loop

        Return t_lstDownloadedOrders
    End Function

    ''' <summary>
    ''' Mirrors DownloadNewOrders, including at least one request and the final empty page ending
    ''' the loop.
    ''' </summary>
    Public Async Function DownloadNewOrdersAsync(lngLastOrderID As Long) As Threading.Tasks.Task(Of List(Of ShopifyOrder))
        Dim t_lstDownloadedOrders = New List(Of ShopifyOrder)

        Dim lstOrders As List(Of ShopifyOrder)
        Do
            Dim tplsRet = Await m_rRequestor.ProcessGetAsync(Of DownloadOrdersModel)("orders.json?since_id=" & lngLastOrderID & "&limit=" & m_intOrderDownloadBatchSize)
            lstOrders = tplsRet.Orders
            t_lstDownloadedOrders.AddRange(lstOrders)

            For Each oiOrderInfo In lstOrders
                ' Like the sync version, the ByVal parameter doubles as the since_id cursor
                ' without affecting the caller.
                If oiOrderInfo.ID > lngLastOrderID Then lngLastOrderID = oiOrderInfo.ID
            Next
        Loop While lstOrders.Count <> 0

        Return t_lstDownloadedOrders
    End Function
    '*** End of DownloadOrders
    '*** DownloadOrder
    Public Async Function DownloadOrderAsync(lngOrderID As Long) As Threading.Tasks.Task(Of ShopifyOrder)
        ' Returns only the object inside the "order" key.
        Dim tplsRet = Await m_rRequestor.ProcessGetAsync(Of DownloadOrderModel)("orders/" & lngOrderID & ".json")
        Return tplsRet.Order
    End Function
    '*** End of DownloadOrder
    '*** CloseOrder
    Public Async Function CloseOrderAsync(lngOrderID As Long) As Threading.Tasks.Task
        ' Posts an empty object like CloseOrder and discards the parsed response.
        Await m_rRequestor.ProcessPostAsync(Of Object)("orders/" & lngOrderID & "/close.json", New Object())
    End Function
    '*** End Of CloseOrder
    '*** ReopenOrder
    Public Async Function ReopenOrderAsync(lngOrderID As Long) As Threading.Tasks.Task
        ' Same pattern as CloseOrderAsync, against the open endpoint.
        Await m_rRequestor.ProcessPostAsync(Of Object)("orders/" & lngOrderID & "/open.json", New Object())
    End Function
    '*** End Of ReopenOrder
    '*** CancelOrder
    Public Async Function CancelOrderAsync(lngOrderID As Long) As Threading.Tasks.Task
        ' Same pattern as CloseOrderAsync, against the cancel endpoint.
        Await m_rRequestor.ProcessPostAsync(Of Object)("orders/" & lngOrderID & "/cancel.json", New Object())
    End Function
    '*** End of CancelOrder
    '*** SetOrderTags
    Public Async Function SetOrderTagsAsync(lngOrderID As Long, strTags As String) As Threading.Tasks.Task(Of ShopifyOrder)
        ' Builds the same id-and-tags body as SetOrderTags.
        Dim otmTagsModel As New OrderTagsModel With {.Order = New OrderTagsOrderModel With {.ID = lngOrderID, .Tags = strTags}}
        ' Parsed as DownloadOrderModel so the full returned order reaches the caller.
        Dim tplsRet = Await m_rRequestor.ProcessPutAsync(Of DownloadOrderModel)("orders/" & lngOrderID & ".json", otmTagsModel)
        Return tplsRet.Order
    End Function
    '*** End of SetOrderTags
    '*** DownloadOrderTransactions
    Public Async Function DownloadOrderTransactionsAsync(lngOrderID As Long) As Threading.Tasks.Task(Of List(Of ShopifyOrderTransaction))
        ' Returns the "transactions" list, which has no default value.
        Dim tplsRet = Await m_rRequestor.ProcessGetAsync(Of DownloadOrderTransactionsModel)("orders/" & lngOrderID & "/transactions.json")
        Return tplsRet.Transactions
    End Function
    '*** End of DownloadOrderTransactions
    '*** UploadOrderTransaction
    Public Async Function UploadOrderTransactionAsync(lngOrderID As Long, sotTransaction As ShopifyOrderTransaction) As Threading.Tasks.Task(Of Long)
        Dim tplsRet = Await m_rRequestor.ProcessPostAsync(Of UploadOrderTransactionsModel)("orders/" & lngOrderID & "/transactions.json", New UploadOrderTransactionsModel(sotTransaction))
        ' Throws InvalidOperationException through .Value when the returned transaction has no ID.
        Return tplsRet.Transaction.ID.Value
    End Function
    '*** End of UploadOrderTransaction
    '*** DownloadOrderFulfillments
    Public Async Function DownloadOrderFulfillmentsAsync(lngOrderID As Long) As Threading.Tasks.Task(Of List(Of ShopifyOrderFulfillment))
        Dim tplsRet = Await m_rRequestor.ProcessGetAsync(Of DownloadOrderFulfillmentsModel)("orders/" & lngOrderID & "/fulfillments.json")
        ' Returns the "fulfillments" list, empty by default.
        Return tplsRet.Fulfillments
    End Function
    '*** End of DownloadOrderFulfillments
    '*** UploadOrderFulfillment
    Public Async Function UploadOrderFulfillmentAsync(lngOrderID As Long, sfFulfillment As ShopifyOrderFulfillment) As Threading.Tasks.Task(Of Long)
        Dim tplsRet = Await m_rRequestor.ProcessPostAsync(Of UploadOrderFulfillmentModel)("orders/" & lngOrderID & "/fulfillments.json", New UploadOrderFulfillmentModel(sfFulfillment))
        ' Throws through .Value when the returned fulfillment has no ID, as in the sync version.
        Return tplsRet.Fulfillment.ID.Value
    End Function
    '*** End of UploadOrderFulfillment
#End Region

#End Region
End Class
End Namespace
