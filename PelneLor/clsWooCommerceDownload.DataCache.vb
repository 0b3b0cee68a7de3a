' Caches WooCommerce orders, products and product variations fetched through one API client built
' from a supplier's settings, so repeat requests for the same ID are answered from memory. Each
' single-item getter checks its dictionary first, downloads on a miss, and turns a not-found error
' code or HTTP 404 into a Nothing result instead of an exception. The bulk order and product
' downloads fill the same per-ID dictionaries that the single-item getters read, so IDs already
' fetched in bulk need no further request. A plain line-item record holding pricing, quantity and
' type values set through its constructor is also defined.
Imports System.Data.SqlClient
Imports System.Net
Imports Valtatia.Logging
Imports Valtatia.WooCommerce

Partial Public Class clsWooCommerceDownload
    Inherits clsTaskBase

#Region " Inner class: Order Line Item "

    ''' <summary>
    ''' Holds one order line's values; every property is assigned once from the matching constructor
    ''' argument.
    ''' </summary>
    Private Class OrderLineItem

#Region " Properties "

        Public Property ProductCode As String
        Public Property UnitOfMeasure As String
        Public Property Taxable As Boolean
        Public Property UnitPriceEx As Decimal
        Public Property UnitPriceInc As Decimal
        Public Property Quantity As Decimal
        Public Property WeightBased As Boolean
        Public Property Cost As Decimal
        Public Property Notes As String
        Public Property ItemType As OrderLineItemTypeEnum

#End Region

        Public Sub New(productCode As String, unitOfMeasure As String, taxable As Boolean, unitPriceEx As Decimal, unitPriceInc As Decimal, quantity As Decimal, weightBased As Boolean, cost As Decimal, notes As String, itemType As OrderLineItemTypeEnum)

            Me.ProductCode = productCode
            Me.UnitOfMeasure = unitOfMeasure
            Me.Taxable = taxable
            Me.UnitPriceEx = unitPriceEx
            Me.UnitPriceInc = unitPriceInc
            Me.Quantity = quantity
            Me.WeightBased = weightBased
            Me.Cost = cost
            Me.Notes = notes
            Me.ItemType = itemType

        End Sub


    End Class

#End Region

#Region " Inner class: Woo Data Cache "

    Partial Private Class WooDataCache

#Region " Constants "

        ''' <summary>
        ''' Matched against WooCommerceException.Code to tell a missing resource apart from other
        ''' API failures.
        ''' </summary>
        Private Const ERROR_ORDER_NOT_FOUND As String = "woocommerce_rest_shop_order_invalid_id"
        Private Const ERROR_PRODUCT_NOT_FOUND As String = "woocommerce_rest_product_invalid_id"
        Private Const ERROR_VARIATION_NOT_FOUND As String = "woocommerce_rest_product_variation_invalid_id"

#End Region

#Region " Member Variables "

        Private ReadOnly _wooApi As WooCommerceApi
        Private ReadOnly _ordersByOrderId As Dictionary(Of Integer, WooCommerceOrder)
        ''' <summary>
        ''' Stays Nothing until GetProductsAsync first runs, so it doubles as the marker that the
        ''' full product list has been downloaded.
        ''' </summary>
        Private _products As List(Of WooCommerceProduct)
        Private ReadOnly _productsByProductId As Dictionary(Of Integer, WooCommerceProduct)
        Private ReadOnly _productVariations As Dictionary(Of Integer, List(Of WooCommerceProductVariation))
        ''' <summary>
        ''' Built alongside _productVariations for the same product ID, indexing that product's
        ''' variations by variation ID.
        ''' </summary>
        Private ReadOnly _productVariationsLookup As Dictionary(Of Integer, Lookup(Of Integer, WooCommerceProductVariation))

#End Region

        Public Sub New(supplier As WooCommerceSupplier)

            _ordersByOrderId = New Dictionary(Of Integer, WooCommerceOrder)
            _productsByProductId = New Dictionary(Of Integer, WooCommerceProduct)
            _productVariations = New Dictionary(Of Integer, List(Of WooCommerceProductVariation))
            _productVariationsLookup = New Dictionary(Of Integer, Lookup(Of Integer, WooCommerceProductVariation))
            ' ApiRateLimit is read as milliseconds and passed as a TimeSpan; the four chunk sizes
            ' are copied onto the client as it is created.
            _wooApi = New WooCommerceApi(supplier.SiteUrl, supplier.ApiKey, supplier.ApiSecret, supplier.ApiAccessMethod, TimeSpan.FromMilliseconds(supplier.ApiRateLimit)) With {
                .OrderDownloadChunkSize = supplier.ApiChunkSizeOrders,
                .ProductDownloadChunkSize = supplier.ApiChunkSizeProducts,
                .AttributeDownloadChunkSize = supplier.ApiChunkSizeAttributes,
                .CategoryDownloadChunkSize = supplier.ApiChunkSizeCategories
            }

        End Sub

#Region " Orders "

        ''' <summary>
        ''' Never consults the cache and always downloads; each result is written by indexer, so an
        ''' order already cached under the same ID is replaced by the newer copy.
        ''' </summary>
        Public Async Function GetOrdersAsync(Optional recordLimit As Integer = -1, Optional afterId As Integer? = Nothing, Optional afterDate As DateTime? = Nothing, Optional status As String = Nothing) As Task(Of List(Of WooCommerceOrder))

            Dim orders As List(Of WooCommerceOrder) = Await _wooApi.DownloadOrdersAsync(recordLimit, afterId, afterDate, status)
            For Each order As WooCommerceOrder In orders
                _ordersByOrderId(order.ID) = order
            Next
            Return orders

        End Function

        Public Async Function GetOrderAsync(orderId As Integer) As Task(Of WooCommerceOrder)

            Dim order As WooCommerceOrder = Nothing
            ' Not-found results are not cached, so asking again for a missing order repeats the
            ' download.
            If Not _ordersByOrderId.TryGetValue(orderId, order) Then
                Try
                    order = Await _wooApi.DownloadOrderAsync(orderId)
                Catch wooEx As WooCommerceException
                    If wooEx.Code = ERROR_ORDER_NOT_FOUND OrElse wooEx.StatusCode = HttpStatusCode.NotFound Then
                        ' Ignore if order not found, return null.
                        Return Nothing
                    End If
                    ' Any other WooCommerce error is rethrown unchanged, keeping its original
                    ' stack trace.
                    Throw
                End Try
                ' Add is reached only after the cache miss above, so the key is not yet present at
                ' this point.
                If order IsNot Nothing Then _ordersByOrderId.Add(orderId, order)
            End If
            Return order

        End Function

#End Region

#Region " Products "

        Public Async Function GetProductsAsync() As Task(Of List(Of WooCommerceProduct))

            ' Only the first call downloads; later calls return the same list instance, which does
            ' not gain products fetched singly by GetProductAsync.
            If _products Is Nothing Then
                _products = Await _wooApi.DownloadProductsAsync()
                For Each product In _products
                    _productsByProductId(product.ID) = product
                Next
            End If
            Return _products

        End Function

        Public Async Function GetProductAsync(productId As Integer) As Task(Of WooCommerceProduct)

            Dim product As WooCommerceProduct = Nothing
            If Not _productsByProductId.TryGetValue(productId, product) Then
                Try
                    product = Await _wooApi.DownloadProductAsync(productId)
                Catch wooEx As WooCommerceException
                    If wooEx.Code = ERROR_PRODUCT_NOT_FOUND OrElse wooEx.StatusCode = HttpStatusCode.NotFound Then
                        ' Ignore if product not found, return null.
                        Return Nothing
                    End If
                    Throw
                End Try
                ' Written by indexer, so a product is stored under the requested ID even if
                ' GetProductsAsync filled the dictionary meanwhile.
                If product IsNot Nothing Then _productsByProductId(productId) = product
            End If
            Return product

        End Function

#End Region

#Region " Product Variations "

        Public Async Function GetProductVariationsAsync(productId As Integer) As Task(Of List(Of WooCommerceProductVariation))

            Dim variations As List(Of WooCommerceProductVariation) = Nothing
            If Not _productVariations.TryGetValue(productId, variations) Then
                Try
                    variations = Await _wooApi.DownloadProductVariationsAsync(productId)
                Catch wooEx As WooCommerceException
                    ' A product-not-found code is also accepted because variations are requested
                    ' per product, so a missing parent product means no variations.
                    If wooEx.Code = ERROR_VARIATION_NOT_FOUND OrElse wooEx.Code = ERROR_PRODUCT_NOT_FOUND OrElse wooEx.StatusCode = HttpStatusCode.NotFound Then
                        ' Ignore if product not found or no variations defined, return null.
                        Return Nothing
                    End If
                    Throw
                End Try
                ' An empty list is cached like any other result; only the not-found path above
                ' returns Nothing without caching.
                _productVariations(productId) = variations
                ' Groups the variations by their ID, so for variations with IDs 5 and 7 the
                ' lookup's key 5 yields just the first; both caches for the product are set
                ' together.
                _productVariationsLookup(productId) = DirectCast(variations.ToLookup(Function(x) x.ID.Value), Lookup(Of Integer, WooCommerceProductVariation))
            End If
            Return variations

        End Function


#End Region

    End Class

#End Region


End Class
