' Caches WooCommerce products and variations for one task run so that order lines can be resolved
' without repeating API requests, and defines two small record types for resolved lines and
' failures. GetProductsAsync downloads the full product list once and fills the by-ID dictionary
' that GetProductAsync checks first. The two variation methods share a list dictionary and a
' lookup dictionary, both keyed by product ID, and whichever method downloads first fills both.
' Not-found responses return Nothing and are not cached, so a later call asks the API again.
Imports Valtatia.WooCommerce

Partial Public Class TaskWooCommerceDownload
    Inherits clsTaskBase

    ''' <summary>
    ''' Holds the result of matching an order line: the Plu string, its product and variation, and a
    ''' nullable weight, so that a missing weight stays distinct from zero.
    ''' </summary>
    Private Class ResolvedLineItem
        Public Plu As String
        Public Product As WooCommerceProduct
        Public Variation As WooCommerceProductVariation
        Public Weight As Decimal?
        Public Sub New(plu As String, product As WooCommerceProduct, variation As WooCommerceProductVariation, weight As Decimal?)
            Me.Plu = plu
            Me.Product = product
            Me.Variation = variation
            Me.Weight = weight
        End Sub
    End Class

    ''' <summary>
    ''' Read-only after construction, because each property is set only through its backing field in
    ''' the constructor.
    ''' </summary>
    Private Class FailureEntry
        Public ReadOnly Property Reason As String
        Public ReadOnly Property WooPLU As String
        Public ReadOnly Property WooOrder As WooCommerceOrder
        Public ReadOnly Property WooLineItem As WooCommerceOrderLineItem
        Public ReadOnly Property WooProduct As WooCommerceProduct
        Public ReadOnly Property WooVariation As WooCommerceProductVariation
        Public Sub New(reason As String, wooPlu As String, wooOrder As WooCommerceOrder, wooLineItem As WooCommerceOrderLineItem, wooProduct As WooCommerceProduct, wooVariation As WooCommerceProductVariation)
            _Reason = reason
            _WooPLU = wooPlu
            _WooOrder = wooOrder
            _WooLineItem = wooLineItem
            _WooProduct = wooProduct
            _WooVariation = wooVariation
        End Sub
    End Class

    Rem Caches WooCommerce data retrieved from the API to avoid repeating requests.
    Partial Private Class WooDataCache

        ''' <summary>
        ''' The first call downloads every product; later calls return the same list with no
        ''' request.
        ''' </summary>
        Public Async Function GetProductsAsync() As Task(Of List(Of WooCommerceProduct))
            If _products Is Nothing Then
                _products = Await _wooApi.DownloadProductsAsync(Nothing)
                For Each product In _products
                    ' Indexing these products lets GetProductAsync answer from memory. If an ID
                    ' appears twice, the later product wins.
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
                Catch ex As WooCommerceException
                    ' Either the WooCommerce error code or an HTTP 404 counts as not found. Any
                    ' other WooCommerceException is rethrown unchanged.
                    If ex.Code = ERROR_PRODUCT_NOT_FOUND OrElse ex.StatusCode = 404 Then
                        Return Nothing
                    End If
                    Throw
                End Try
                ' A Nothing result is not stored, so it cannot hide a later successful download.
                If product IsNot Nothing Then
                    _productsByProductId(productId) = product
                End If
            End If
            Return product
        End Function

        Public Async Function GetProductVariationsAsync(productId As Integer) As Task(Of List(Of WooCommerceProductVariation))
            Dim productVariations As List(Of WooCommerceProductVariation) = Nothing
            If Not _productVariations.TryGetValue(productId, productVariations) Then
                Try
                    productVariations = Await _wooApi.DownloadProductVariationsAsync(productId, Nothing)
                Catch ex As WooCommerceException
                    If ex.Code = ERROR_VARIATION_NOT_FOUND OrElse _
                       ex.Code = ERROR_PRODUCT_NOT_FOUND OrElse _
                       ex.StatusCode = 404 Then
                        Return Nothing
                    End If
                    Throw
                End Try
                ' Both dictionaries are written together so that GetProductVariationAsync finds
                ' the lookup after this call without downloading again.
                _productVariations(productId) = productVariations
                _productVariationsLookup(productId) = _
                    productVariations.ToLookup(Function(x) x.ID.Value)
            End If
            Return productVariations
        End Function

        Public Async Function GetProductVariationAsync(productId As Integer, variationId As Integer) As Task(Of WooCommerceProductVariation)
            Dim productVariationsLookup As Lookup(Of Integer, WooCommerceProductVariation) = Nothing
            ' A miss downloads the product's whole variation list, so later calls for any
            ' variation of the same product make no request.
            If Not _productVariationsLookup.TryGetValue(productId, productVariationsLookup) Then
                Dim productVariations As List(Of WooCommerceProductVariation)
                Try
                    productVariations = Await _wooApi.DownloadProductVariationsAsync(productId, Nothing)
                Catch ex As WooCommerceException
                    If ex.Code = ERROR_VARIATION_NOT_FOUND OrElse _
                       ex.Code = ERROR_PRODUCT_NOT_FOUND OrElse _
                       ex.StatusCode = 404 Then
                        Return Nothing
                    End If
                    Throw
                End Try
                productVariationsLookup = productVariations.ToLookup(Function(x) x.ID.Value)
                _productVariations(productId) = productVariations
                _productVariationsLookup(productId) = productVariationsLookup
            End If
            ' A Lookup returns an empty sequence for an absent key, so an unknown variation gives
            ' Nothing. For example, if product 12 has variations 30 and 31, asking for 32 returns
            ' Nothing without a new request. Among duplicate IDs, the first one wins.
            Return productVariationsLookup(variationId).FirstOrDefault
        End Function

    End Class

End Class
