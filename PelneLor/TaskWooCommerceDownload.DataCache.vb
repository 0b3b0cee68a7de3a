' Wraps a WooCommerce API client built from a supplier's settings and keeps downloaded orders in
' memory by ID, so repeated lookups skip the network. Bulk downloads fill the cache. Single
' lookups check the cache first, then fetch and store the order. Both metadata writers first
' resolve the order through the single lookup, send the change to the API, and then copy the same
' values into the cached order object.
Imports Valtatia.WooCommerce
Imports System.Threading.Tasks
Imports System.Linq

Partial Public Class TaskWooCommerceDownload
    Inherits clsTaskBase

    Partial Private Class WooDataCache
        ''' <summary>
        ''' Matched against WooCommerceException.Code so that a missing order gives a Nothing result
        ''' instead of an error.
        ''' </summary>
        Private Const ERROR_ORDER_NOT_FOUND = "woocommerce_rest_shop_order_invalid_id"
        Private Const ERROR_PRODUCT_NOT_FOUND = "woocommerce_rest_product_invalid_id"
        Private Const ERROR_VARIATION_NOT_FOUND = "woocommerce_rest_product_variation_invalid_id"

        Private ReadOnly _wooApi As WooCommerceApi

        ' Cache these things so we don't hammer the API needlessly
        Private ReadOnly _ordersByOrderId As New Dictionary(Of Integer, WooCommerceOrder)
        Private _products As List(Of WooCommerceProduct)
        Private ReadOnly _productsByProductId As New Dictionary(Of Integer, WooCommerceProduct)
        Private ReadOnly _productVariations As New Dictionary(Of Integer, List(Of WooCommerceProductVariation))
        Private ReadOnly _productVariationsLookup As New Dictionary(Of Integer, Lookup(Of Integer, WooCommerceProductVariation))

        Public Sub New(supplier As WooCommerceSupplier)
            ' The rate limit is stored in milliseconds, so an ApiRateLimit of 500 becomes a
            ' half-second TimeSpan. The chunk sizes, timeout and cache-busting parameter name are
            ' copied straight from the supplier.
            _wooApi = New WooCommerceApi(supplier.SiteUrl, supplier.ApiKey, supplier.ApiSecret, supplier.ApiAccessMethod, TimeSpan.FromMilliseconds(supplier.ApiRateLimit)) With {
                .OrderDownloadChunkSize = supplier.ApiChunkSizeOrders,
                .ProductDownloadChunkSize = supplier.ApiChunkSizeProducts,
                .AttributeDownloadChunkSize = supplier.ApiChunkSizeAttributes,
                .CategoryDownloadChunkSize = supplier.ApiChunkSizeCategories,
                .Timeout = supplier.ApiTimeout,
                .CacheBusingParamName = supplier.CacheBustingParam
            }

            ' The client's default user agent is kept unless the supplier gives a non-empty
            ' override.
            If Not String.IsNullOrEmpty(supplier.UserAgentOverride) Then
                _wooApi.UserAgent = supplier.UserAgentOverride
            End If

        End Sub

        Public Async Function GetOrdersAsync(Optional recordLimit As Integer = -1,
                                       Optional afterId As Integer? = Nothing,
                                       Optional afterDate As DateTime? = Nothing,
                                       Optional status As String = Nothing,
                                       Optional extraParams As Dictionary(Of String, String) = Nothing) As Task(Of List(Of WooCommerceOrder))
            Dim orders = Await _wooApi.DownloadOrdersAsync(recordLimit, afterId, afterDate, status, extraParams)
            For Each currentOrder In orders
                ' Indexer assignment overwrites any existing entry, so a fresh download replaces
                ' an older cached copy. If the same ID appears twice in one result, the later
                ' order wins.
                _ordersByOrderId(currentOrder.ID) = currentOrder
            Next
            Return orders

        End Function

        Public Async Function GetOrderAsync(orderId As Integer) As Task(Of WooCommerceOrder)
            Dim returnVal As WooCommerceOrder = Nothing

            ' On a cache hit the cached object is returned without an API call, even if the order
            ' has changed on the site since it was cached.
            If Not _ordersByOrderId.TryGetValue(orderId, returnVal) Then
                Try

                    ' A not-found code or an HTTP 404 returns Nothing without caching anything, so
                    ' a later call for the same ID asks the API again.
                    returnVal = Await _wooApi.DownloadOrderAsync(orderId)

                Catch ex As WooCommerceException When ex.Code = ERROR_ORDER_NOT_FOUND OrElse ex.StatusCode = 404
                    ' The order may have been deleted.
                    Return Nothing

                End Try

                If returnVal IsNot Nothing Then

                    ' Reached only after a cache miss. A null result is never stored.
                    _ordersByOrderId.Add(orderId, returnVal)

                End If
            End If

            Return returnVal

        End Function

        ''' <summary>
        ''' Fetching through GetOrderAsync first means the cached instance gets updated, so later
        ''' lookups see the new value. The API write comes before the local update, so if the write
        ''' throws, the cached order is left unchanged.
        ''' </summary>
        Public Async Function SetOrderMetadataAsync(orderId As Integer, key As String, value As String) As Task

            Dim theOrder = Await GetOrderAsync(orderId)
            If theOrder Is Nothing Then
                Throw New ApplicationException($"Cannot set metadata for order ID {orderId} as it cannot be found")
            End If

            Await _wooApi.SetOrderMetadataAsync(orderId, New Dictionary(Of String, String) From {
                {key, value}
            })

            ' Keep our local copy updated to avoid conflicts
            theOrder.MetaDataValue(key) = value

        End Function

        ''' <summary>
        ''' Same as the single-key version, but sends every pair in one API call and then applies
        ''' each pair to the cached order.
        ''' </summary>
        Public Async Function SetOrderMetadataAsync(orderId As Integer, values As Dictionary(Of String, String)) As Task

            Dim theOrder = Await GetOrderAsync(orderId)
            If theOrder Is Nothing Then
                Throw New ApplicationException($"Cannot set metadata for order ID {orderId} as it cannot be found")
            End If

            Await _wooApi.SetOrderMetadataAsync(orderId, values)

            ' Keep our local copy updated to avoid conflicts
            For Each currentPair In values
                theOrder.MetaDataValue(currentPair.Key) = currentPair.Value
            Next

        End Function

    End Class

End Class
