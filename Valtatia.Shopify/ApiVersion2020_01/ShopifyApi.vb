' Wraps the Shopify REST endpoints for products, variants, orders, transactions and fulfillments,
' pinned to API version "2020-01". Each public method builds a relative resource path such as
' "orders/5.json" and passes it to one of the shared requestor's Get, Post, Put or Delete calls.
' Where a body is sent, it is first wrapped in a private envelope model. The response is then
' unwrapped from the envelope property named by its JSON root key. The connection properties hold
' no values of their own; they read and write the requestor, and every sync method has an Async
' twin with the same path and envelope.
Imports Valtatia.Shopify.Core
Imports Newtonsoft.Json

Namespace ApiVersion2020_01
    Public Class ShopifyApi

        ''' <summary>
        ''' Passed to every requestor constructor and returned by the read-only ApiVersion, so an
        ''' instance of this class cannot switch API versions at runtime.
        ''' </summary>
        Private Const API_VERSION = "2020-01"

        ''' <summary>
        ''' The one requestor every property and method delegates to; it is assigned only in the
        ''' constructors and never replaced afterward.
        ''' </summary>
        Private m_rRequestor As ShopifyRequestor

        ''' <summary>
        ''' Nothing is cached here: reads and writes go straight to the requestor's ApiUri, so a
        ''' value set through this property is what the requestor holds.
        ''' </summary>
        Public Property ApiUrl As String
            Get
                Return m_rRequestor.ApiUri
            End Get
            Set(value As String)
                m_rRequestor.ApiUri = value
            End Set
        End Property

        ''' <summary>
        ''' Passes through to the requestor's ApiKey, like the other connection properties.
        ''' </summary>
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
        ''' Exposes the requestor's AuthData object, the structured form of the authorization data
        ''' next to the plain ApiAccessToken string.
        ''' </summary>
        Public Property ApiAccessTokenObject As ShopifyAuthData
            Get
                Return m_rRequestor.AuthData
            End Get
            Set(value As ShopifyAuthData)
                m_rRequestor.AuthData = value
            End Set
        End Property

        ''' <summary>
        ''' The TimeSpan is stored on the requestor, not here; it is kept with the other connection
        ''' settings the requestor holds.
        ''' </summary>
        Public Property ApiRateLimit As TimeSpan
            Get
                Return m_rRequestor.ApiRateLimit
            End Get
            Set(value As TimeSpan)
                m_rRequestor.ApiRateLimit = value
            End Set
        End Property

        ''' <summary>
        ''' Reports the constant the requestor was built with, so callers can see which API version
        ''' this wrapper targets.
        ''' </summary>
        Public ReadOnly Property ApiVersion As String
            Get
                Return API_VERSION
            End Get
        End Property

        ''' <summary>
        ''' Gives the requestor only the version; URL and credentials are left to be set later
        ''' through the properties.
        ''' </summary>
        Public Sub New()
            m_rRequestor = New ShopifyRequestor(API_VERSION)
        End Sub

        ''' <summary>
        ''' Supplies the shop URL, key and password together with the fixed version when the
        ''' requestor is created.
        ''' </summary>
        Public Sub New(strApiUrl As String, strApiKey As String, strApiPassword As String)
            m_rRequestor = New ShopifyRequestor(strApiUrl,
                                                API_VERSION,
                                                strApiKey,
                                                strApiPassword)
        End Sub

        ''' <summary>
        ''' Adds an access token and an AuthorizationMethod to the key and password, letting the
        ''' requestor choose how requests are authorized.
        ''' </summary>
        Public Sub New(strApiUrl As String, strApiKey As String, strApiPassword As String, strApiAccessToken As String, amAuthMethod As AuthorizationMethod)
            m_rRequestor = New ShopifyRequestor(strApiUrl,
                                                API_VERSION,
                                                strApiKey,
                                                strApiPassword,
                                                strApiAccessToken,
                                                amAuthMethod)
        End Sub

#Region "Products Methods"

        ''' <summary>
        ''' Matches a response shaped {"products":[...]}; the initializer means that if the
        ''' "products" key is absent, Json.NET leaves an empty list rather than Nothing.
        ''' </summary>
        Private Class DownloadProductsModel

            <JsonProperty("products")>
            Public Property Products As New List(Of ShopifyProduct)

        End Class

        ''' <summary>
        ''' Issues a single GET with no query parameters and returns whatever list that one response
        ''' carries.
        ''' </summary>
        Public Function DownloadProducts() As List(Of ShopifyProduct)
            Dim dpmModel = m_rRequestor.ProcessGet(Of DownloadProductsModel)("products.json")

            Dim lstProducts = dpmModel.Products

            Return lstProducts
        End Function

        ''' <summary>
        ''' Used in both directions: the product is serialized under the "product" key for POST and
        ''' PUT, and the server's reply under the same key is deserialized back into it.
        ''' </summary>
        Private Class UploadProductModel

            <JsonProperty("product")>
            Public Property Product As ShopifyProduct

            Public Sub New(spProduct As ShopifyProduct)
                Product = spProduct
            End Sub

        End Class

        ''' <summary>
        ''' JsonProperty maps the "variant" key onto VariantData, so the CLR property name does not
        ''' have to match the JSON key.
        ''' </summary>
        Private Class DownloadProductVariantModel

            <JsonProperty("variant")>
            Public Property VariantData As ShopifyProductVariant

        End Class

        ''' <summary>
        ''' Variants are addressed by their own ID, not nested under a product; for example 123
        ''' gives "variants/123.json".
        ''' </summary>
        Public Function DownloadProductVariant(lngVariantID As Long) As ShopifyProductVariant
            Dim dpsvmModel = m_rRequestor.ProcessGet(Of DownloadProductVariantModel)("variants/" & lngVariantID & ".json")

            Dim rVariant = dpsvmModel.VariantData

            Return rVariant
        End Function

        ''' <summary>
        ''' The returned ID comes from the server's response envelope, not from spProduct, so a
        ''' product sent without an ID still yields the one the server assigned.
        ''' </summary>
        Public Function UploadProduct(spProduct As ShopifyProduct) As Long
            Dim upmModel = m_rRequestor.ProcessPost(Of UploadProductModel)("products.json", New UploadProductModel(spProduct))
            Dim lngProductID = upmModel.Product.ID

            Return lngProductID
        End Function

        Public Function UpdateProduct(spProduct As ShopifyProduct) As Long
            ' The path is built from spProduct.ID, so the product must already carry its server
            ' ID; ID 42 gives a PUT to "products/42.json", and the ID echoed back is returned.
            Dim upmModel = m_rRequestor.ProcessPut(Of UploadProductModel)("products/" & spProduct.ID & ".json", New UploadProductModel(spProduct))
            Dim lngProductID = upmModel.Product.ID

            Return lngProductID
        End Function

        Public Sub DeleteProduct(lngProductID As Long)
            ' Sends a DELETE and reads no response body.
            m_rRequestor.ProcessDelete("products/" & lngProductID & ".json")
        End Sub

#End Region

#Region "Orders Methods"

        ''' <summary>
        ''' Envelope for the "orders" list; like the products model, it defaults to an empty list
        ''' when the key is missing.
        ''' </summary>
        Private Class DownloadOrdersModel

            <JsonProperty("orders")>
            Public Property Orders As New List(Of ShopifyOrder)

        End Class

        ''' <summary>
        ''' Envelope for a single order under the "order" key.
        ''' </summary>
        Private Class DownloadOrderModel

            <JsonProperty("order")>
            Public Property Order As ShopifyOrder

        End Class

        ''' <summary>
        ''' This list has no initializer, so when the "transactions" key is missing the property
        ''' stays Nothing, unlike the orders and fulfillments models.
        ''' </summary>
        Private Class DownloadOrderTransactionsModel

            <JsonProperty("transactions")>
            Public Property Transactions As List(Of ShopifyOrderTransaction)

        End Class

        ''' <summary>
        ''' Wraps one transaction under "transaction" for the POST, and receives the server's copy
        ''' under the same key.
        ''' </summary>
        Private Class UploadOrderTransactionsModel

            <JsonProperty("transaction")>
            Public Property Transaction As ShopifyOrderTransaction

            Public Sub New(sotTransaction As ShopifyOrderTransaction)
                Transaction = sotTransaction
            End Sub

        End Class

        ''' <summary>
        ''' Envelope for the "fulfillments" list, empty by default when the key is absent.
        ''' </summary>
        Private Class DownloadOrderFulfillmentsModel

            <JsonProperty("fulfillments")>
            Public Property Fulfillments As New List(Of ShopifyOrderFulfillment)

        End Class

        ''' <summary>
        ''' Wraps one fulfillment under "fulfillment" for the POST; the server's copy is read back
        ''' through the same property.
        ''' </summary>
        Private Class UploadOrderFulfillmentModel

            <JsonProperty("fulfillment")>
            Public Property Fulfillment As ShopifyOrderFulfillment

            Public Sub New(sfFulfillment As ShopifyOrderFulfillment)
                Fulfillment = sfFulfillment
            End Sub

        End Class

        Public Function DownloadOrders() As List(Of ShopifyOrder)
            Dim dommModel = m_rRequestor.ProcessGet(Of DownloadOrdersModel)("orders.json")

            Dim lstOrders = dommModel.Orders

            Return lstOrders
        End Function

        ''' <summary>
        ''' The caller supplies the last order ID it has seen, and it is appended as a query
        ''' parameter; for example 1000 gives "orders.json?since_id=1000".
        ''' </summary>
        Public Function DownloadNewOrders(lngLastOrderID As Long) As List(Of ShopifyOrder)
            Dim strUri = "orders.json?since_id=" & lngLastOrderID
            Dim dommModel = m_rRequestor.ProcessGet(Of DownloadOrdersModel)(strUri)

            Dim lstOrders = dommModel.Orders

            Return lstOrders
        End Function

        Public Function DownloadOrder(lngOrderID As Long) As ShopifyOrder
            ' A single order is addressed by ID; for example 77 gives "orders/77.json".
            Dim strUri = "orders/" & lngOrderID & ".json"
            Dim domModel = m_rRequestor.ProcessGet(Of DownloadOrderModel)(strUri)
            Dim rOrder = domModel.Order

            Return rOrder
        End Function

        ''' <summary>
        ''' Close, reopen and cancel each POST an empty object to an action path under the order;
        ''' the response is deserialized as Object and discarded.
        ''' </summary>
        Public Sub CloseOrder(lngOrderID As Long)
            Dim strUri = "orders/" & lngOrderID & "/close.json"

            m_rRequestor.ProcessPost(Of Object)(strUri, New Object)
        End Sub

        Public Sub ReopenOrder(lngOrderID As Long)
            Dim strUri = "orders/" & lngOrderID & "/open.json"

            m_rRequestor.ProcessPost(Of Object)(strUri, New Object)
        End Sub

        Public Sub CancelOrder(lngOrderID As Long)
            Dim strUri = "orders/" & lngOrderID & "/cancel.json"

            m_rRequestor.ProcessPost(Of Object)(strUri, New Object)
        End Sub

#End Region

#Region "Order Transactions Methods"

        ''' <summary>
        ''' Reads the order's transactions from "orders/{id}/transactions.json"; per the model
        ''' above, the result can be Nothing if the key is absent.
        ''' </summary>
        Public Function DownloadOrderTransactions(lngOrderID As Long) As List(Of ShopifyOrderTransaction)
            Dim strUri = "orders/" & lngOrderID & "/transactions.json"
            Dim dotmModel = m_rRequestor.ProcessGet(Of DownloadOrderTransactionsModel)(strUri)

            Dim lstTransactions = dotmModel.Transactions

            Return lstTransactions
        End Function

        ''' <summary>
        ''' Posts to the same path used for reading transactions; the new transaction's ID is taken
        ''' from the response envelope and unwrapped with .Value to give the Long return.
        ''' </summary>
        Public Function UploadOrderTransaction(lngOrderID As Long, sotTransaction As ShopifyOrderTransaction) As Long
            Dim strUri = "orders/" & lngOrderID & "/transactions.json"
            Dim uotmModel = m_rRequestor.ProcessPost(Of UploadOrderTransactionsModel)(strUri, New UploadOrderTransactionsModel(sotTransaction))

            Dim lngTransactionID = uotmModel.Transaction.ID.Value

            Return lngTransactionID
        End Function

#End Region

#Region "Order Fulfillments Methods"

        ''' <summary>
        ''' Reads the fulfillments nested under one order, for example
        ''' "orders/77/fulfillments.json".
        ''' </summary>
        Public Function DownloadOrderFulfillments(lngOrderID As Long) As List(Of ShopifyOrderFulfillment)
            Dim dofmModel = m_rRequestor.ProcessGet(Of DownloadOrderFulfillmentsModel)("orders/" & lngOrderID & "/fulfillments.json")

            Dim lstFulfillments = dofmModel.Fulfillments

            Return lstFulfillments
        End Function

        ''' <summary>
        ''' Posts the wrapped fulfillment under the order's path and returns the ID from the
        ''' server's reply, unwrapped with .Value like the transaction ID.
        ''' </summary>
        Public Function UploadOrderFulfillment(lngOrderID As Long, sfFulfillment As ShopifyOrderFulfillment) As Long
            Dim uofmModel = m_rRequestor.ProcessPost(Of UploadOrderFulfillmentModel)("orders/" & lngOrderID & "/fulfillments.json", New UploadOrderFulfillmentModel(sfFulfillment))

            Dim lngFulfillmentID = uofmModel.Fulfillment.ID.Value

            Return lngFulfillmentID
        End Function

#End Region

#Region "Async"

#Region "Products Async Methods"

        ''' <summary>
        ''' Async twin of DownloadProducts: the same path and envelope, awaited through
        ''' ProcessGetAsync.
        ''' </summary>
        Public Async Function DownloadProductsAsync() As Task(Of List(Of ShopifyProduct))
            Dim lstProducts As List(Of ShopifyProduct)

            Dim dpmModel = Await m_rRequestor.ProcessGetAsync(Of DownloadProductsModel)("products.json")
            lstProducts = dpmModel.Products

            Return lstProducts
        End Function

        ''' <summary>
        ''' Same "variants/{id}.json" path as the sync version, with the variant unwrapped from the
        ''' awaited envelope.
        ''' </summary>
        Public Async Function DownloadProductVariantAsync(lngVariantID As Long) As Task(Of ShopifyProductVariant)
            Dim rVariant As ShopifyProductVariant

            Dim dpsvmModel = Await m_rRequestor.ProcessGetAsync(Of DownloadProductVariantModel)("variants/" & lngVariantID & ".json")
            rVariant = dpsvmModel.VariantData

            Return rVariant
        End Function

        ''' <summary>
        ''' Awaits the POST and returns the server-assigned ID from the response, as UploadProduct
        ''' does.
        ''' </summary>
        Public Async Function UploadProductAsync(spProduct As ShopifyProduct) As Task(Of Long)
            Dim lngProductID As Long

            Dim upmModel = Await m_rRequestor.ProcessPostAsync(Of UploadProductModel)("products.json", New UploadProductModel(spProduct))
            lngProductID = upmModel.Product.ID

            Return lngProductID
        End Function

        ''' <summary>
        ''' As with UpdateProduct, spProduct.ID selects the path, so it must hold the product's
        ''' server ID before the call.
        ''' </summary>
        Public Async Function UpdateProductAsync(spProduct As ShopifyProduct) As Task(Of Long)
            Dim lngProductID As Long

            Dim upmModel = Await m_rRequestor.ProcessPutAsync(Of UploadProductModel)("products/" & spProduct.ID & ".json", New UploadProductModel(spProduct))
            lngProductID = upmModel.Product.ID

            Return lngProductID
        End Function

        ''' <summary>
        ''' Awaits the DELETE; the bare Return simply completes the returned Task.
        ''' </summary>
        Public Async Function DeleteProductAsync(lngProductID As Long) As Task
            Await m_rRequestor.ProcessDeleteAsync("products/" & lngProductID & ".json")

            Return
        End Function

#End Region

#Region "Orders Async Methods"

        Public Async Function DownloadOrdersAsync() As Task(Of List(Of ShopifyOrder))
            Dim lstOrders As List(Of ShopifyOrder)

            Dim dommModel = Await m_rRequestor.ProcessGetAsync(Of DownloadOrdersModel)("orders.json")
            lstOrders = dommModel.Orders

            Return lstOrders
        End Function

        ''' <summary>
        ''' Builds the same since_id query string as DownloadNewOrders before awaiting the GET.
        ''' </summary>
        Public Async Function DownloadNewOrdersAsync(lngLastOrderID As Long) As Task(Of List(Of ShopifyOrder))
            Dim lstOrders As List(Of ShopifyOrder)

            Dim strUri = "orders.json?since_id=" & lngLastOrderID
            Dim dommModel = Await m_rRequestor.ProcessGetAsync(Of DownloadOrdersModel)(strUri)
            lstOrders = dommModel.Orders

            Return lstOrders
        End Function

        Public Async Function DownloadOrderAsync(lngOrderID As Long) As Task(Of ShopifyOrder)
            Dim rOrder As ShopifyOrder

            Dim strUri = "orders/" & lngOrderID & ".json"
            Dim domModel = Await m_rRequestor.ProcessGetAsync(Of DownloadOrderModel)(strUri)
            rOrder = domModel.Order

            Return rOrder
        End Function

        ''' <summary>
        ''' Awaits the POST of an empty object to the close action and ignores the deserialized
        ''' result.
        ''' </summary>
        Public Async Function CloseOrderAsync(lngOrderID As Long) As Task
            Dim strUri = "orders/" & lngOrderID & "/close.json"

            Await m_rRequestor.ProcessPostAsync(Of Object)(strUri, New Object)
        End Function

        Public Async Function ReopenOrderAsync(lngOrderID As Long) As Task
            Dim strUri = "orders/" & lngOrderID & "/open.json"

            Await m_rRequestor.ProcessPostAsync(Of Object)(strUri, New Object)
        End Function

        Public Async Function CancelOrderAsync(lngOrderID As Long) As Task
            Dim strUri = "orders/" & lngOrderID & "/cancel.json"

            Await m_rRequestor.ProcessPostAsync(Of Object)(strUri, New Object)
        End Function

#End Region

#Region "Order Transactions Async Methods"

        ''' <summary>
        ''' Awaited version of DownloadOrderTransactions; it can also return Nothing when the
        ''' "transactions" key is missing.
        ''' </summary>
        Public Async Function DownloadOrderTransactionsAsync(lngOrderID As Long) As Task(Of List(Of ShopifyOrderTransaction))
            Dim lstTransactions As List(Of ShopifyOrderTransaction)

            Dim dotmModel = Await m_rRequestor.ProcessGetAsync(Of DownloadOrderTransactionsModel)("orders/" & lngOrderID & "/transactions.json")
            lstTransactions = dotmModel.Transactions

            Return lstTransactions
        End Function

        ''' <summary>
        ''' Awaits the POST, then unwraps the new transaction's ID with .Value, matching the sync
        ''' version.
        ''' </summary>
        Public Async Function UploadOrderTransactionAsync(lngOrderID As Long, sotTransaction As ShopifyOrderTransaction) As Task(Of Long)
            Dim lngTransactionID As Long

            Dim strUri = "orders/" & lngOrderID & "/transactions.json"
            Dim uotmModel = Await m_rRequestor.ProcessPostAsync(Of UploadOrderTransactionsModel)(strUri, New UploadOrderTransactionsModel(sotTransaction))
            lngTransactionID = uotmModel.Transaction.ID.Value

            Return lngTransactionID
        End Function

#End Region

#Region "Order Fulfillments Async Methods"

        Public Async Function DownloadOrderFulfillmentsAsync(lngOrderID As Long) As Task(Of List(Of ShopifyOrderFulfillment))
            Dim lstFulfillments As List(Of ShopifyOrderFulfillment)

            Dim dofmModel = Await m_rRequestor.ProcessGetAsync(Of DownloadOrderFulfillmentsModel)("orders/" & lngOrderID & "/fulfillments.json")
            lstFulfillments = dofmModel.Fulfillments

            Return lstFulfillments
        End Function

        ''' <summary>
        ''' Awaits the fulfillment POST and returns the ID from the server's reply, unwrapped with
        ''' .Value.
        ''' </summary>
        Public Async Function UploadOrderFulfillmentAsync(lngOrderID As Long, sfFulfillment As ShopifyOrderFulfillment) As Task(Of Long)
            Dim lngFulfillmentID As Long

            Dim uofmModel = Await m_rRequestor.ProcessPostAsync(Of UploadOrderFulfillmentModel)("orders/" & lngOrderID & "/fulfillments.json", New UploadOrderFulfillmentModel(sfFulfillment))
            lngFulfillmentID = uofmModel.Fulfillment.ID.Value

            Return lngFulfillmentID
        End Function

#End Region

#End Region

    End Class
End Namespace
