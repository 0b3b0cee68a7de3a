Option Strict On
Option Explicit On

Imports Newtonsoft.Json
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Web

Namespace ApiVersion2023_10
    ''' <summary>
    ''' Each instance owns one ShopifyRequestor, and every request goes through it. The API version
    ''' passed to the requestor is always the API_VERSION constant.
    ''' </summary>
    Public Class ShopifyApi

#Region "Supporting classes"

        ' This is the root model for the list of products.
        ' The model for all of the other requests exactly corresponds to the JSON fields.
        Private Class DownloadProductsModel
            ''' <summary>
            ''' The list starts empty, so when the key is absent from the JSON, Products stays an
            ''' empty list instead of Nothing.
            ''' </summary>
            <JsonProperty("products")> _
            Public Property Products As New List(Of ShopifyProduct)
        End Class

        ' This data structure is used for creating/updating a product.
        Private Class UploadProductModel
            <JsonProperty("product")> _
            Public Property Product As ShopifyProduct

            ''' <summary>
            ''' The product is sent under the "product" root. The response is read back through the
            ''' same type.
            ''' </summary>
            Public Sub New(ByVal spProduct As ShopifyProduct)
                Product = spProduct
            End Sub
        End Class

        ' This is the root model for getting a product variant.
        Private Class DownloadProductVariantModel
            <JsonProperty("variant")> _
            Public Property VariantData As ShopifyProductVariant
        End Class

        ' This class is used when retrieving orders.
        Private Class DownloadOrdersModel
            ''' <summary>
            ''' The download loops call .Count on this list, which is why it starts empty rather
            ''' than Nothing.
            ''' </summary>
            <JsonProperty("orders")> _
            Public Property Orders As New List(Of ShopifyOrder)
        End Class

        ' This class is used when retrieving a particular order.
        Private Class DownloadOrderModel
            <JsonProperty("order")> _
            Public Property Order As ShopifyOrder
        End Class

        ' This class is used when retrieving order transactions.
        Private Class DownloadOrderTransactionsModel
            ''' <summary>
            ''' This property has no initializer, unlike the other list models, so it stays Nothing
            ''' if "transactions" is absent.
            ''' </summary>
            <JsonProperty("transactions")> _
            Public Property Transactions As List(Of ShopifyOrderTransaction)
        End Class

        ' This class is used when creating an order transaction.
        Private Class UploadOrderTransactionsModel
            <JsonProperty("transaction")> _
            Public Property Transaction As ShopifyOrderTransaction

            ''' <summary>
            ''' The transaction is sent under the "transaction" root, and the response is read
            ''' through the same model.
            ''' </summary>
            Public Sub New(ByVal sotTransaction As ShopifyOrderTransaction)
                Transaction = sotTransaction
            End Sub
        End Class

        ' This class is used when retrieving a particular fulfillment order.
        Private Class DownloadFulfillmentOrderModel
            ''' <summary>
            ''' Starts as a new object, so an absent key yields an empty fulfillment order rather
            ''' than Nothing.
            ''' </summary>
            <JsonProperty("fulfillment_order")> _
            Public Property FulfillmentOrder As New ShopifyFulfillmentOrder
        End Class

        ' This class is used when retrieving multiple fulfillment orders
        ' for an order.
        Private Class DownloadFulfillmentOrdersModel
            <JsonProperty("fulfillment_orders")> _
            Public Property FulfillmentOrders As New List(Of ShopifyFulfillmentOrder)
        End Class

        ' This class is used when retrieving fulfillments
        ' for a fulfillment order.
        Private Class DownloadFulfillmentsModel
            <JsonProperty("fulfillments")> _
            Public Property Fulfillments As New List(Of ShopifyFulfillment)
        End Class

        ' This class is used when creating a fulfillment
        Private Class UploadFulfillmentModelRequest
            <JsonProperty("fulfillment")> _
            Public Property Fulfillment As UploadFulfillmentLineItemsModel

            Public Sub New(ByVal lngFulfillmentOrderID As Long, ByVal lstFulfillmentOrderLineItems As List(Of ShopifyFulfillmentOrderLineItem), ByVal blnNotifyCustomer As Boolean)
                ' Wraps a single fulfillment order in the list the request body expects. The JSON
                ' looks like
                ' {"fulfillment":{"line_items_by_fulfillment_order":[{"fulfillment_order_id":5,"fulfillment_order_line_items":[...]}],"notify_customer":false}}.
                Fulfillment = New UploadFulfillmentLineItemsModel(New List(Of UploadFulfillmentLineItemsByFulfillmentOrderModel)(New UploadFulfillmentLineItemsByFulfillmentOrderModel() {
                    New UploadFulfillmentLineItemsByFulfillmentOrderModel(lngFulfillmentOrderID, lstFulfillmentOrderLineItems)
                }), blnNotifyCustomer)
            End Sub
        End Class

        ' This class is used when creating a fulfillment
        Private Class UploadFulfillmentModelResponse
            <JsonProperty("fulfillment")> _
            Public Property Fulfillment As ShopifyFulfillment
        End Class

        ' This class is used when creating a fulfillment
        Private Class UploadFulfillmentLineItemsModel
            <JsonProperty("line_items_by_fulfillment_order")> _
            Public Property LineItemsByFulfillmentOrder As List(Of UploadFulfillmentLineItemsByFulfillmentOrderModel)

            <JsonProperty("notify_customer")> _
            Public Property NotifyCustomer As Boolean

            Public Sub New(ByVal lstLineItemsByFulfillmentOrder As List(Of UploadFulfillmentLineItemsByFulfillmentOrderModel), ByVal blnNotifyCustomer As Boolean)
                LineItemsByFulfillmentOrder = lstLineItemsByFulfillmentOrder
                NotifyCustomer = blnNotifyCustomer
            End Sub
        End Class

        ' This class is used when creating a fulfillment
        Private Class UploadFulfillmentLineItemsByFulfillmentOrderModel
            <JsonProperty("fulfillment_order_id")> _
            Public Property FulfillmentOrderID As Long

            <JsonProperty("fulfillment_order_line_items")> _
            Public Property FulfillmentOrderLineItems As List(Of ShopifyFulfillmentOrderLineItem)

            Public Sub New(ByVal lngFulfillmentOrderID As Long, ByVal lstFulfillmentOrderLineItems As List(Of ShopifyFulfillmentOrderLineItem))
                FulfillmentOrderID = lngFulfillmentOrderID
                FulfillmentOrderLineItems = lstFulfillmentOrderLineItems
            End Sub
        End Class

        ' This class is used when updating order tag
        Private Class OrderTagsModel
            <JsonProperty("order")> _
            Public Property Order As OrderTagsOrderModel
        End Class

        ' This class is used when downloading order tag
        Private Class OrdersTagsModel
            ''' <summary>
            ''' Used with fields=id,tags, so only those two fields are filled for each order.
            ''' </summary>
            <JsonProperty("orders")> _
            Public Property Orders As New List(Of OrderTagsOrderModel)
        End Class

        ''' <summary>
        ''' Serves two purposes: it is the trimmed order read while scanning tags, and the body sent
        ''' when setting tags.
        ''' </summary>
        Private Class OrderTagsOrderModel
            <JsonProperty("id")> _
            Public Property ID As Long
            ''' <summary>
            ''' A single string that holds all tags separated by comma and space, not a list.
            ''' </summary>
            <JsonProperty("tags")> _
            Public Property Tags As String
        End Class

#End Region

        ' The API version is burned into the class as a constant.
        Private Const API_VERSION As String = "2023-10"

        ' This Requestor knows how to make calls to the Shopify servers.
        Private ReadOnly m_rRequestor As ShopifyRequestor

#Region "Constructors"

        Public Sub New()
            m_rRequestor = New ShopifyRequestor(API_VERSION)
        End Sub

        Public Sub New(ByVal strApiUrl As String, ByVal strApiAccessToken As String)
            m_rRequestor = New ShopifyRequestor(strApiUrl, API_VERSION, strApiAccessToken)
        End Sub

        Public Sub New(ByVal strApiUrl As String, ByVal strApiKey As String, ByVal strApiPassword As String)
            ' Basic authentication needs no access token, so Nothing is passed for it.
            m_rRequestor = New ShopifyRequestor(strApiUrl, API_VERSION, strApiKey, strApiPassword, Nothing, AuthorizationMethod.HttpBasicAuth)
        End Sub

        ''' <summary>
        ''' The caller chooses the auth method. Credentials that the method does not use may be
        ''' Nothing.
        ''' </summary>
        Public Sub New(ByVal strApiUrl As String, ByVal strApiKey As String, ByVal strApiPassword As String, ByVal strApiAccessToken As String, ByVal amAuthMethod As AuthorizationMethod)
            m_rRequestor = New ShopifyRequestor(strApiUrl, API_VERSION, strApiKey, strApiPassword, strApiAccessToken, amAuthMethod)
        End Sub

#End Region

#Region "Properties"

        ''' <summary>
        ''' This class keeps no copy of these settings. Each property reads and writes the
        ''' requestor, so a change applies to every later call.
        ''' </summary>
        Public Property ApiUrl As String
            Get
                Return m_rRequestor.ApiUri
            End Get
            Set(ByVal value As String)
                m_rRequestor.ApiUri = value
            End Set
        End Property

        Public Property ApiKey As String
            Get
                Return m_rRequestor.ApiKey
            End Get
            Set(ByVal value As String)
                m_rRequestor.ApiKey = value
            End Set
        End Property

        Public Property ApiPassword As String
            Get
                Return m_rRequestor.ApiPassword
            End Get
            Set(ByVal value As String)
                m_rRequestor.ApiPassword = value
            End Set
        End Property

        Public Property ApiAccessToken As String
            Get
                Return m_rRequestor.ApiAccessToken
            End Get
            Set(ByVal value As String)
                m_rRequestor.ApiAccessToken = value
            End Set
        End Property

        Public Property ApiAccessTokenObject As ShopifyAuthData
            Get
                Return m_rRequestor.AuthData
            End Get
            Set(ByVal value As ShopifyAuthData)
                m_rRequestor.AuthData = value
            End Set
        End Property

        Public Property AuthMethod As AuthorizationMethod
            Get
                Return m_rRequestor.AuthMethod
            End Get
            Set(ByVal value As AuthorizationMethod)
                m_rRequestor.AuthMethod = value
            End Set
        End Property

        ''' <summary>
        ''' Forwarded to the requestor, which alone decides how this value is applied.
        ''' </summary>
        Public Property ApiRateLimit As TimeSpan
            Get
                Return m_rRequestor.ApiRateLimit
            End Get
            Set(ByVal value As TimeSpan)
                m_rRequestor.ApiRateLimit = value
            End Set
        End Property

        ' This virtual property just returns the API version for which this dll was compiled.
        Public ReadOnly Property ApiVersion As String
            Get
                ' Comes from the compiled constant and is never read from the server.
                Return API_VERSION
            End Get
        End Property

        Public Property OrderDownloadBatchSize As Integer
            Get
                Return m_intOrderDownloadBatchSize
            End Get
            Set(value As Integer)
                ' Min order batch size is 1, and max is 250.
                m_intOrderDownloadBatchSize = Math.Min(250, Math.Max(1, value))
            End Set
        End Property

        ''' <summary>
        ''' The field initializer skips the setter's clamp, so any default must stay between 1 and
        ''' 250.
        ''' </summary>
        Private m_intOrderDownloadBatchSize As Integer = 250

#End Region

#Region "Products"

        ' This is a Shopify function that lets us download every product in the store.
        Public Function DownloadProducts() As List(Of ShopifyProduct)

            ' The products list will hold all products downloaded from the store.
            Dim lstProducts As New List(Of ShopifyProduct)

            Dim strGetEndpoint As String = "products.json"

            ' Keep retrieving products until there aren't any more.
            Do
                ' Paging follows the NextEndpoint that the requestor returns. Paging stops when
                ' that is Nothing or empty, and the first page is always requested.
                Dim rResult = m_rRequestor.ProcessGetNav(Of DownloadProductsModel)(strGetEndpoint)
                lstProducts.AddRange(rResult.Value.Products)
                ' The next request uses the endpoint the server gave, not a count kept here.
                strGetEndpoint = rResult.NextEndpoint
            Loop While Not String.IsNullOrEmpty(strGetEndpoint)

            Return lstProducts

        End Function

        ' This is a Shopify function that lets us download a particular product variant.
        Public Function DownloadProductVariant(ByVal lngVariantID As Long) As ShopifyProductVariant
            ' The Long ID is concatenated into the path in decimal form.
            Return m_rRequestor.ProcessGet(Of DownloadProductVariantModel)("variants/" & lngVariantID & ".json").VariantData
        End Function

        ' This is a Shopify function that lets us create a product.
        Public Function CreateProduct(ByVal spProduct As ShopifyProduct) As Long
            ' The new ID is read from the response body, because spProduct is sent as given and
            ' its own ID is not used for creation.
            Return m_rRequestor.ProcessPost(Of UploadProductModel)("products.json", New UploadProductModel(spProduct)).Product.ID
        End Function

        ' This is a Shopify function that lets us update a product.
        Public Function UpdateProduct(ByVal spProduct As ShopifyProduct) As Long
            ' The URL is built from spProduct.ID, so the product must already exist and carry its
            ' store ID.
            Return m_rRequestor.ProcessPut(Of UploadProductModel)("products/" & spProduct.ID & ".json", New UploadProductModel(spProduct)).Product.ID
        End Function

        ' This is a Shopify function that lets us delete a product.
        Public Sub DeleteProduct(ByVal lngProductID As Long)
            m_rRequestor.ProcessDelete("products/" & lngProductID & ".json")
        End Sub

#End Region

#Region "Orders"

        ''' <summary>
        ''' Runs in two phases. First it pages through only the id and tags of every order after
        ''' lngLastOrderID (Nothing counts as 0) and queues the IDs whose tags do not contain
        ''' strTag. Then it downloads the full orders for those IDs in groups of ten.
        ''' </summary>
        Public Function DownloadOrdersWithoutTag(ByVal strTag As String, Optional ByVal lngLastOrderID As Long? = Nothing) As List(Of ShopifyOrder)
            ' Initialize a generic list that will eventually contain
            ' all orders downloaded from the store.
            Dim lstAllFilteredOrders As New List(Of ShopifyOrder)()
            ' Create a queue of order IDs, which will use to batch
            ' download the orders. The limit to batch download orders 
            ' are 10 per call.
            Dim lstOrders As List(Of OrderTagsOrderModel)
            ' Filled completely before any full order is downloaded, so memory grows with the
            ' number of untagged orders.
            Dim qOrderIDsWithoutTag As New Queue(Of Long)()
            Dim boolIsOrderWithTag As Boolean
            Dim lstBatchFilteredOrders As List(Of ShopifyOrder)

            ' Initialize a new LastOrderID, this will be use to iterate the
            ' download of orders from last order downloaded.
            Dim lngNewLastOrderID As Long = If(lngLastOrderID, 0)

            ' Holds the current batch of at most ten IDs, which are joined as "1,2,3" for the ids
            ' filter.
            Dim lstOrderIDs As New List(Of Long)()

            ' To download all the orders, we will use the orders.json endpoint
            ' passing lngLastOrderID with 0 so that it will get orders since_id 0.
            ' It will download everything, even orders imported and
            ' placed in the archives.
            lstOrders = m_rRequestor.ProcessGet(Of OrdersTagsModel)(
                "orders.json?since_id=" & lngNewLastOrderID & "&limit=" & OrderDownloadBatchSize & "&fields=id,tags"
            ).Orders

            ' The scan stops only when a page comes back empty. Each page moves since_id forward,
            ' so the last request is always an empty one.
            While lstOrders.Count <> 0
                ' Add order IDs into the queue that don't have the tag.
                For Each dataObject In lstOrders
                    ' Check if order has tag.
                    boolIsOrderWithTag = False
                    ' Tags arrive as one string joined by comma and space. For example, "paid,
                    ' Shipped" splits into "paid" and "Shipped". An empty tag string gives no
                    ' entries, so that order counts as untagged. The match is exact apart from
                    ' letter case, so a tag with a different spelling or extra spaces does not
                    ' match.
                    For Each singleTag In dataObject.Tags.Split(New String() {", "},
                    StringSplitOptions.RemoveEmptyEntries)
                        ' The dll will string compare the tags.
                        If String.Equals(singleTag, strTag, StringComparison.OrdinalIgnoreCase) Then
                            ' One match is enough to skip the order, so the scan stops at the
                            ' first match.
                            boolIsOrderWithTag = True
                            Exit For
                        End If
                    Next
                    ' Add order to queue if the order is not tagged yet.
                    If Not boolIsOrderWithTag Then
                        ' The queue keeps the order in which IDs were seen, so the batches below
                        ' follow the order of the ID pages.
                        qOrderIDsWithoutTag.Enqueue(dataObject.ID)
                    End If
                Next

                ' After adding the order ID's that are not tagged, update the last Order ID
                ' for the next call to retrieve orders after this ID.
                For Each dataObject In lstOrders
                    ' We want to track the last order ID that we've downloaded, so that we can
                    ' use it in the next GET call with the since_id filter..
                    If dataObject.ID > lngNewLastOrderID Then
                        ' The largest ID in the page is used rather than the last one, so this
                        ' does not depend on how the page is sorted. For example, a page holding
                        ' 120, 150 and 140 moves since_id to 150. The next call then returns only
                        ' IDs above 150.
                        lngNewLastOrderID = dataObject.ID
                    End If
                Next

                ' Then, for each GET call, we'll use the most current lngLastOrderID so it will
                ' always give us an updated set of orders.
                lstOrders = m_rRequestor.ProcessGet(Of OrdersTagsModel)(
                    "orders.json?since_id=" & lngNewLastOrderID & "&limit=" & OrderDownloadBatchSize & "&fields=id,tags"
                ).Orders
            End While

            ' Download all orders available this to receive all as well as archives.
            ' 10 orders is the set number that we will batch during download.
            While qOrderIDsWithoutTag.Count <> 0
                ' The same list is reused for every batch, so it must be cleared before it is
                ' refilled.
                lstOrderIDs.Clear()
                ' Each batch takes at most ten IDs. For example, 23 queued IDs give batches of 10,
                ' 10 and 3, which means three requests.
                While qOrderIDsWithoutTag.Count <> 0 AndAlso lstOrderIDs.Count < 10
                    lstOrderIDs.Add(qOrderIDsWithoutTag.Dequeue())
                End While
                ' The orders come back in the order the server returns them, which is not
                ' necessarily the order the IDs were queued in.
                lstBatchFilteredOrders = m_rRequestor.ProcessGet(Of DownloadOrdersModel)(
                    "orders.json?ids=" & String.Join(",", lstOrderIDs.ToArray())
                ).Orders
                lstAllFilteredOrders.AddRange(lstBatchFilteredOrders)
            End While
            ' If every order already carries the tag, no batch request is made and the result is
            ' an empty list.
            Return lstAllFilteredOrders
        End Function

        ' This function allows us to download all orders, even archived orders
        Public Function DownloadOrders() As List(Of ShopifyOrder)

            ' Initialize a generic list that will eventually contain
            ' all orders downloaded from the store.
            Dim lstAllOrders As New List(Of ShopifyOrder)

            ' To download all the orders, we will use the orders.json endpoint.
            ' It will download everything, even orders imported and
            ' placed in the archives.
            Dim lstOrders = m_rRequestor.ProcessGet(Of DownloadOrdersModel)(
                "orders.json?since_id=0&limit=" & OrderDownloadBatchSize
            ).Orders

            ' This starts at 0. It is read only after the first page, which is requested with
            ' since_id 0.
            Dim lngLastOrderID As Long
            ' The loop ends on the first empty page. An empty store costs one request and returns
            ' an empty list.
            While lstOrders.Count <> 0
                lstAllOrders.AddRange(lstOrders)

                ' We want to track the last order ID that we've downloaded, so that we can
                ' use it in the next GET call with the since_id filter..
                For Each dataObject In lstOrders
                    ' The largest ID seen moves since_id forward, whatever the sort order within
                    ' the page. If the ID never grew, the same page would be fetched again.
                    If dataObject.ID > lngLastOrderID Then
                        lngLastOrderID = dataObject.ID
                    End If
                Next

                lstOrders = m_rRequestor.ProcessGet(Of DownloadOrdersModel)(
                    "orders.json?since_id=" & lngLastOrderID & "&limit=" & OrderDownloadBatchSize
                ).Orders
            End While

            Return lstAllOrders
        End Function

        ' This function allows us to download all new orders since
        ' the last order downloaded.
        Public Function DownloadNewOrders(lngLastOrderID As Long) As List(Of ShopifyOrder)

            ' Initialize a generic list that will eventually contain
            ' all orders downloaded from the store.
            Dim lstAllOrders As New List(Of ShopifyOrder)

            ' Initialize a generic list that will serve as a cache for the
            ' orders that were downloaded in each call to the endpoint.
            Dim lstOrders As List(Of ShopifyOrder)

            ' A Do loop always makes at least one request. When there are no newer orders, that
            ' single call returns an empty page and the result is empty. Otherwise one extra empty
            ' page is fetched to detect the end.
            Do
                ' To download all the orders created since the latest order
                ' downloaded so far, we will use the orders.json endpoint
                ' passing in lngLastOrderID so that it will get orders since_id 
                ' this last order.
                lstOrders = m_rRequestor.ProcessGet(Of DownloadOrdersModel)(
                    "orders.json?since_id=" & lngLastOrderID & "&limit=" & OrderDownloadBatchSize
                ).Orders

                ' Add the downloaded orders on this iteration to the
                ' list of orders.
                lstAllOrders.AddRange(lstOrders)

                ' We want to track the last Order downloaded so far, since
                ' we'll use it to get new orders since the last one downloaded. 
                For Each dataObject In lstOrders
                    ' lngLastOrderID is passed ByVal, so moving it forward here does not change
                    ' the caller's variable. The caller must work out the new high-water mark from
                    ' the returned orders.
                    If dataObject.ID > lngLastOrderID Then
                        lngLastOrderID = dataObject.ID
                    End If
                Next
            Loop While lstOrders.Count <> 0

            Return lstAllOrders
        End Function

        ' This is a Shopify function that lets us download a particular order.
        Public Function DownloadOrder(ByVal lngOrderID As Long) As ShopifyOrder
            ' Returns Order from the "order" root, which is Nothing if that key is absent.
            Return m_rRequestor.ProcessGet(Of DownloadOrderModel)("orders/" & lngOrderID & ".json").Order
        End Function

        ' This is a Shopify function that lets us close an order.
        Public Sub CloseOrder(ByVal lngOrderID As Long)
            ' The body is an empty JSON object. Reading the response as Object means nothing from
            ' it is mapped or returned.
            m_rRequestor.ProcessPost(Of Object)("orders/" & lngOrderID & "/close.json", New Object())
        End Sub

        ' This is a Shopify function that lets us reopen an order.
        Public Sub ReopenOrder(ByVal lngOrderID As Long)
            m_rRequestor.ProcessPost(Of Object)("orders/" & lngOrderID & "/open.json", New Object())
        End Sub

        ' This is a Shopify function that lets us cancel an order.
        Public Sub CancelOrder(ByVal lngOrderID As Long)
            m_rRequestor.ProcessPost(Of Object)("orders/" & lngOrderID & "/cancel.json", New Object())
        End Sub

        ' This is a Shopify function that let's us set tags to an order.
        Public Function SetOrderTags(ByVal lngOrderID As Long, ByVal strTags As String) As ShopifyOrder
            ' The body holds only id and tags, so no other order field is sent. strTags is sent as
            ' the whole tag string, in the same comma-and-space form that DownloadOrdersWithoutTag
            ' splits.
            Dim otmOrderTagsModel As New OrderTagsModel With {
                .Order = New OrderTagsOrderModel With {
                    .ID = lngOrderID,
                    .Tags = strTags
                }
            }
            ' The request and the response both use the "order" root, so the response is read
            ' through DownloadOrderModel.
            Return m_rRequestor.ProcessPut(Of DownloadOrderModel)("orders/" & lngOrderID & ".json", otmOrderTagsModel).Order
        End Function

        ' This is a Shopify function that lets us download a set of transactions for a particular order.
        Public Function DownloadOrderTransactions(ByVal lngOrderID As Long) As List(Of ShopifyOrderTransaction)
            Return m_rRequestor.ProcessGet(Of DownloadOrderTransactionsModel)("orders/" & lngOrderID & "/transactions.json").Transactions
        End Function

        ' This is a Shopify function that lets us create a transaction for an order.
        Public Function CreateOrderTransaction(ByVal lngOrderID As Long, ByVal sotTransaction As ShopifyOrderTransaction) As Long
            ' Transaction.ID is nullable, and .Value throws InvalidOperationException if the
            ' server returns no id. The returned ID comes from the response, not from
            ' sotTransaction.
            Return m_rRequestor.ProcessPost(Of UploadOrderTransactionsModel)("orders/" & lngOrderID & "/transactions.json",
                                           New UploadOrderTransactionsModel(sotTransaction)).Transaction.ID.Value
        End Function

#End Region

#Region "Fulfillments"

        ' This is a Shopify function that lets us download a fulfillment order
        Public Function DownloadFulfillmentOrder(ByVal lngFulfillmentOrderID As Long) As ShopifyFulfillmentOrder
            Return m_rRequestor.ProcessGet(Of DownloadFulfillmentOrderModel)("fulfillment_orders/" & lngFulfillmentOrderID & ".json").FulfillmentOrder
        End Function

        ' This is a Shopify function that lets us download all fulfillment orders for an order
        Public Function DownloadFulfillmentOrdersForOrder(ByVal lngOrderID As Long) As List(Of ShopifyFulfillmentOrder)
            Return m_rRequestor.ProcessGet(Of DownloadFulfillmentOrdersModel)("orders/" & lngOrderID & "/fulfillment_orders.json").FulfillmentOrders
        End Function

        ' This is a Shopify function that lets us download fulfillments that have already been created
        ' for a fulfillment order                           
        Public Function DownloadFulfillmentsForFulfillmentOrder(ByVal lngFulfillmentOrderID As Long) As List(Of ShopifyFulfillment)
            Return m_rRequestor.ProcessGet(Of DownloadFulfillmentsModel)("fulfillment_orders/" & lngFulfillmentOrderID & "/fulfillments.json").Fulfillments
        End Function

        ' This is a Shopify function that lets us download fulfillments that have already been created
        ' for an order
        Public Function DownloadFulfillmentsForOrder(ByVal lngOrderID As Long) As List(Of ShopifyFulfillment)
            Return m_rRequestor.ProcessGet(Of DownloadFulfillmentsModel)("orders/" & lngOrderID & "/fulfillments.json").Fulfillments
        End Function

        ' This is a Shopify function that lets us create a fulfillment.
        Public Function CreateFulfillmentForFulfillmentOrder(ByVal lngFulfillmentOrderID As Long, ByVal lstFulfillmentOrderLineItems As List(Of ShopifyFulfillmentOrderLineItem), ByVal blnNotifyCustomer As Boolean) As ShopifyFulfillment
            ' This blocking version returns the whole fulfillment from the response. The async
            ' version returns only its ID.
            Return m_rRequestor.ProcessPost(Of UploadFulfillmentModelResponse)("fulfillments.json", New UploadFulfillmentModelRequest(lngFulfillmentOrderID, lstFulfillmentOrderLineItems, blnNotifyCustomer)).Fulfillment
        End Function

#End Region

#Region "Async"

#Region "Products"
        ' This is a Shopify function that lets us download every product in the store (async).
        Public Async Function DownloadProductsAsync() As Task(Of List(Of ShopifyProduct))

            ' The products list will hold all products downloaded from the store.
            Dim lstProducts As New List(Of ShopifyProduct)

            Dim strGetEndpoint As String = "products.json"

            ' Keep retrieving products until there aren't any more.
            Do
                ' Same paging rule as DownloadProducts: continue until NextEndpoint is empty.
                Dim rResult = Await m_rRequestor.ProcessGetNavAsync(Of DownloadProductsModel)(strGetEndpoint)
                lstProducts.AddRange(rResult.Value.Products)
                strGetEndpoint = rResult.NextEndpoint
            Loop While Not String.IsNullOrEmpty(strGetEndpoint)

            Return lstProducts

        End Function

        ' This is a Shopify function that lets us download a particular product variant (async).
        Public Async Function DownloadProductVariantAsync(lngVariantID As Long) As Task(Of ShopifyProductVariant)
            Dim spvResult = Await m_rRequestor.ProcessGetAsync(Of DownloadProductVariantModel)(
                "variants/" & lngVariantID & ".json"
            )
            Return spvResult.VariantData
        End Function

        ' This is a Shopify function that lets us create a product (async).
        Public Async Function CreateProductAsync(ByVal spProduct As ShopifyProduct) As Task(Of Long)
            Dim upmResult = Await m_rRequestor.ProcessPostAsync(Of UploadProductModel)(
                "products.json",
                New UploadProductModel(spProduct)
            )
            Return upmResult.Product.ID
        End Function

        ' This is a Shopify function that lets us update a product (async).
        Public Async Function UpdateProductAsync(ByVal spProduct As ShopifyProduct) As Task(Of Long)
            Dim upmResult = Await m_rRequestor.ProcessPutAsync(Of UploadProductModel)(
                "products/" & spProduct.ID & ".json",
                New UploadProductModel(spProduct)
            )
            Return upmResult.Product.ID
        End Function

        ' This is a Shopify function that lets us delete a product (async).
        Public Async Function DeleteProductAsync(ByVal lngProductID As Long) As Task
            Await m_rRequestor.ProcessDeleteAsync("products/" & lngProductID & ".json")
        End Function
#End Region

#Region "Orders"
        ' This function allows us to download all orders, even archived orders (async).
        Public Async Function DownloadOrdersAsync() As Task(Of List(Of ShopifyOrder))

            ' Initialize a generic list that will eventually contain
            ' all orders downloaded from the store.
            Dim lstAllOrders As New List(Of ShopifyOrder)

            ' To download all the orders, we will use the orders.json endpoint.
            ' It will download everything, even orders imported and
            ' placed in the archives.
            Dim lstOrders = (Await m_rRequestor.ProcessGetAsync(Of DownloadOrdersModel)(
                "orders.json?since_id=0&limit=" & OrderDownloadBatchSize
            )).Orders

            ' Starts at 0, the same as in the blocking version, and is first used after the first
            ' page.
            Dim lngLastOrderID As Long
            While lstOrders.Count <> 0
                lstAllOrders.AddRange(lstOrders)

                ' We want to track the last order ID that we've downloaded, so that we can
                ' use it in the next GET call with the since_id filter..
                For Each dataObject In lstOrders
                    If dataObject.ID > lngLastOrderID Then
                        lngLastOrderID = dataObject.ID
                    End If
                Next

                ' The Await must be in parentheses so that .Orders is read from the awaited result
                ' and not from the Task.
                lstOrders = (Await m_rRequestor.ProcessGetAsync(Of DownloadOrdersModel)(
                    "orders.json?since_id=" & lngLastOrderID & "&limit=" & OrderDownloadBatchSize
                )).Orders
            End While

            Return lstAllOrders
        End Function

        ' This function allows us to download all new orders since
        ' the last order downloaded (async).
        Public Async Function DownloadNewOrdersAsync(ByVal lngLastOrderID As Long) As Task(Of List(Of ShopifyOrder))

            ' Initialize a generic list that will eventually contain
            ' all orders downloaded from the store.
            Dim lstAllOrders As New List(Of ShopifyOrder)()

            ' Initialize a generic list that will serve as a cache for the
            ' orders that were downloaded in each call to the endpoint.
            Dim lstOrders As List(Of ShopifyOrder)

            Do
                ' To download all the orders created since the latest order
                ' downloaded so far, we will use the orders.json endpoint
                ' passing in lngLastOrderID so that it will get orders since_id 
                ' this last order.
                Dim rResult = Await m_rRequestor.ProcessGetAsync(Of DownloadOrdersModel)(
                    "orders.json?since_id=" & lngLastOrderID & "&limit=" & OrderDownloadBatchSize
                )
                ' Same stop rule as the blocking version: the loop ends on the first empty page.
                lstOrders = rResult.Orders

                ' Add the downloaded orders on this iteration to the
                ' list of orders.
                lstAllOrders.AddRange(lstOrders)

                ' We want to track the last Order downloaded so far, since
                ' we'll use it to get new orders since the last one downloaded. 
                For Each dataObject In lstOrders
                    ' Moves forward only the local copy, because the parameter is ByVal.
                    If dataObject.ID > lngLastOrderID Then
                        lngLastOrderID = dataObject.ID
                    End If
                Next
            Loop While lstOrders.Count <> 0

            Return lstAllOrders
        End Function

        ' This is a Shopify function that lets us download a particular order (async).
        Public Async Function DownloadOrderAsync(ByVal lngOrderID As Long) As Task(Of ShopifyOrder)
            Dim dorResult = Await m_rRequestor.ProcessGetAsync(Of DownloadOrderModel)("orders/" & lngOrderID & ".json")
            Return dorResult.Order
        End Function

        ' This is a Shopify function that lets us close an order (async).
        Public Async Function CloseOrderAsync(ByVal lngOrderID As Long) As Task
            Await m_rRequestor.ProcessPostAsync(Of Object)("orders/" & lngOrderID & "/close.json", New Object())
        End Function

        ' This is a Shopify function that lets us reopen an order (async).
        Public Async Function ReopenOrderAsync(ByVal lngOrderID As Long) As Task
            Await m_rRequestor.ProcessPostAsync(Of Object)("orders/" & lngOrderID & "/open.json", New Object())
        End Function

        ' This is a Shopify function that lets us cancel an order (async).
        Public Async Function CancelOrderAsync(ByVal lngOrderID As Long) As Task
            Await m_rRequestor.ProcessPostAsync(Of Object)("orders/" & lngOrderID & "/cancel.json", New Object())
        End Function

        ' This is a Shopify function that let's us set tags to an order (async).
        Public Async Function SetOrderTagsAsync(ByVal lngOrderID As Long, ByVal strTags As String) As Task(Of ShopifyOrder)
            Dim otmOrderTagsModel As New OrderTagsModel With {
                .Order = New OrderTagsOrderModel With {
                    .ID = lngOrderID,
                    .Tags = strTags
                }
            }
            Dim dorResult = Await m_rRequestor.ProcessPutAsync(Of DownloadOrderModel)(
                    "orders/" & lngOrderID & ".json", otmOrderTagsModel
                )
            Return dorResult.Order
        End Function

        ' This is a Shopify function that lets us download a set of transactions for a particular order (async).
        Public Async Function DownloadOrderTransactionsAsync(lngOrderID As Long) As Task(Of List(Of ShopifyOrderTransaction))
            Dim dotmResult = Await m_rRequestor.ProcessGetAsync(Of DownloadOrderTransactionsModel)(
                "orders/" & lngOrderID & "/transactions.json"
            )
            Return dotmResult.Transactions
        End Function

        ' This is a Shopify function that lets us create a transaction for an order (async).
        Public Async Function CreateOrderTransactionAsync(lngOrderID As Long, sotTransaction As ShopifyOrderTransaction) As Task(Of Long)
            Dim uotmResult = Await m_rRequestor.ProcessPostAsync(Of UploadOrderTransactionsModel)(
                "orders/" & lngOrderID & "/transactions.json",
                New UploadOrderTransactionsModel(sotTransaction)
            )
            ' Throws in the same way as the blocking version when the response has no transaction
            ' id.
            Return uotmResult.Transaction.ID.Value
        End Function
#End Region

#Region "Fulfillments"

        ' This is a Shopify function that lets us download a fulfillment order (async)
        Public Async Function DownloadFulfillmentOrderAsync(ByVal lngFulfillmentOrderID As Long) As Task(Of ShopifyFulfillmentOrder)
            Dim dforResult = Await m_rRequestor.ProcessGetAsync(Of DownloadFulfillmentOrderModel)(
                "fulfillment_orders/" & lngFulfillmentOrderID & ".json"
            )
            Return dforResult.FulfillmentOrder
        End Function

        ' This is a Shopify function that lets us download all fulfillment orders for an order (async)
        Public Async Function DownloadFulfillmentOrdersForOrderAsync(lngOrderID As Long) As Task(Of List(Of ShopifyFulfillmentOrder))
            Dim dfomResult = Await m_rRequestor.ProcessGetAsync(Of DownloadFulfillmentOrdersModel)(
                "orders/" & lngOrderID & "/fulfillment_orders.json"
            )
            Return dfomResult.FulfillmentOrders
        End Function

        ' This is a Shopify function that lets us download fulfillments that have already been created
        ' for a fulfillment order (async).                           
        Public Async Function DownloadFulfillmentsForFulfillmentOrderAsync(lngFulfillmentOrderID As Long) As Task(Of List(Of ShopifyFulfillment))
            Dim dfmResult = Await m_rRequestor.ProcessGetAsync(Of DownloadFulfillmentsModel)(
                "fulfillment_orders/" & lngFulfillmentOrderID & "/fulfillments.json"
            )
            Return dfmResult.Fulfillments
        End Function

        ' This is a Shopify function that lets us download fulfillments that have already been created
        ' for an order (async)
        Public Async Function DownloadFulfillmentsForOrderAsync(lngOrderID As Long) As Task(Of List(Of ShopifyFulfillment))
            Dim dfmResult = Await m_rRequestor.ProcessGetAsync(Of DownloadFulfillmentsModel)(
                "orders/" & lngOrderID & "/fulfillments.json"
            )
            Return dfmResult.Fulfillments
        End Function

        ' This is a Shopify function that lets us create a fulfillment for a fulfillment order (async)
        Public Async Function CreateFulfillmentForFulfillmentOrderAsync(lngFulfillmentOrderID As Long, lstFulfillmentOrderLineItems As List(Of ShopifyFulfillmentOrderLineItem), blnNotifyCustomer As Boolean) As Task(Of Long)
            Dim ufmResult = Await m_rRequestor.ProcessPostAsync(Of UploadFulfillmentModelResponse)(
                "fulfillments.json",
                New UploadFulfillmentModelRequest(lngFulfillmentOrderID, lstFulfillmentOrderLineItems, blnNotifyCustomer)
            )
            ' ID is nullable, so .Value throws InvalidOperationException if the response carries
            ' no id.
            Return ufmResult.Fulfillment.ID.Value
        End Function

#End Region

#End Region

    End Class
End Namespace
