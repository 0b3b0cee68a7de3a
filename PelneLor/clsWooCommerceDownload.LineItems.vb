' Scales the quantity on each order line item by a per-variation weight, and drops orders already
' recorded as downloaded. Product and variation data come from WooDataCache, which downloads each
' product's variations once and serves later lookups from memory. When the variation metadata
' gives no weight, the weight comes from the supplier's table keyed by the lowercased variation
' description. Problems are added to a caller-supplied FailureEntry list instead of being thrown,
' and the Boolean result tells the caller whether every line item resolved.
Imports Valtatia.WooCommerce
Imports Newtonsoft.Json
Imports SMSOrders

Partial Public Class clsWooCommerceDownload
  Inherits clsTaskBase

  Partial Private Class WooDataCache

    ''' <summary>
    ''' On the first request for a product, all its variations are downloaded and cached by product
    ''' ID. Later calls for any variation of that product are answered from the cache.
    ''' </summary>
    Public Async Function GetProductVariationAsync(productId As Integer, variationId As Integer) As Task(Of WooCommerceProductVariation)
      Dim lookup As Lookup(Of Integer, WooCommerceProductVariation) = Nothing
      If Not _productVariationsLookup.TryGetValue(productId, lookup) Then
        Dim productVariations As List(Of WooCommerceProductVariation)
        Try
          productVariations = Await _wooApi.DownloadProductVariationsAsync(productId)
        Catch ex As WooCommerceException
          ' Not-found errors return Nothing without caching anything, so a later call for the same
          ' product tries the download again. Any other WooCommerce error is rethrown.
          If ex.Code = ERROR_VARIATION_NOT_FOUND OrElse
             ex.Code = ERROR_PRODUCT_NOT_FOUND OrElse
             ex.StatusCode = 404 Then
            Return Nothing
          Else
            Throw
          End If
        End Try
        lookup = productVariations.ToLookup(Function(x) x.ID.Value)
        ' The raw list is kept next to the lookup, under the same product ID key.
        _productVariations(productId) = productVariations
        _productVariationsLookup(productId) = lookup
      End If
      Return lookup(variationId).FirstOrDefault()
    End Function
  End Class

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
  ''' Immutable record of why a line item was rejected, holding whatever order, product and
  ''' variation had been resolved at that point. The callers in this file always pass Nothing for
  ''' the PLU.
  ''' </summary>
  Private Class FailureEntry
    Private _Reason As String
    Private _WooPLU As String
    Private _WooOrder As WooCommerceOrder
    Private _WooLineItem As WooCommerceOrderLineItem
    Private _WooProduct As WooCommerceProduct
    Private _WooVariation As WooCommerceProductVariation

    Public ReadOnly Property Reason As String
      Get
        Return _Reason
      End Get
    End Property

    Public ReadOnly Property WooPLU As String
      Get
        Return _WooPLU
      End Get
    End Property

    Public ReadOnly Property WooOrder As WooCommerceOrder
      Get
        Return _WooOrder
      End Get
    End Property

    Public ReadOnly Property WooLineItem As WooCommerceOrderLineItem
      Get
        Return _WooLineItem
      End Get
    End Property

    Public ReadOnly Property WooProduct As WooCommerceProduct
      Get
        Return _WooProduct
      End Get
    End Property

    Public ReadOnly Property WooVariation As WooCommerceProductVariation
      Get
        Return _WooVariation
      End Get
    End Property

    Public Sub New(reason As String, wooPlu As String, wooOrder As WooCommerceOrder, wooLineItem As WooCommerceOrderLineItem, wooProduct As WooCommerceProduct, wooVariation As WooCommerceProductVariation)
      _Reason = reason
      _WooPLU = wooPlu
      _WooOrder = wooOrder
      _WooLineItem = wooLineItem
      _WooProduct = wooProduct
      _WooVariation = wooVariation
    End Sub
  End Class

  '-----------------------------------------------------------------------------
  ' This function ensures the quantity on the order line items matches the
  ' expectations of SMS, that being the variation multiplier should already
  ' have been applied to the quantity. We pass in a supplier which may
  ' specify a dictionary of product weights. These are simple static weight
  ' fallbacks used only when a variation's metadata is missing, and the
  ' variation MULTIPLIER is of the form expected by the dictionary key.
  '
  Private Async Function AdjustLineItemQuantitiesByVariationMultipliersAsync(supplier As WooCommerceSupplier, wooData As WooDataCache, order As WooCommerceOrder, failures As List(Of FailureEntry)) As Task(Of Boolean)

    Dim productWeights As Dictionary(Of String, Decimal)
    Dim productWeightsDefined As Boolean

    productWeights = New Dictionary(Of String, Decimal)()
    For Each w In supplier.ProductWeightVariantsWeights
      productWeights(w.Text.ToLower()) = w.Weight
    Next
    ' Starts True and becomes False on any failure. The loop keeps going after a failure, so every
    ' bad line item is recorded, not just the first.
    productWeightsDefined = True

    For Each wooLineItem In order.LineItems

      Dim wooProduct As WooCommerceProduct
      Dim wooVariation As WooCommerceProductVariation

      ' The product is fetched for every line item. A missing product is recorded with both
      ' product and variation left as Nothing.
      wooProduct = Await wooData.GetProductAsync(wooLineItem.ProductID)
      If wooProduct Is Nothing Then
        failures.Add(New FailureEntry(
                     "WooCommerce product not found",
                     Nothing,
                     order,
                     wooLineItem,
                     wooProduct,
                     Nothing))
        productWeightsDefined = False
        Continue For
      End If

      ' Line items for products that are not "variable" keep their quantity unchanged.
      If wooProduct.Type = "variable" Then

        Dim wooProductVariations As List(Of WooCommerceProductVariation)

        ' A VariationID of 0 is accepted only when the product has exactly one variation, and that
        ' variation is then used.
        If wooLineItem.VariationID = 0 Then
          wooProductVariations = Await wooData.GetProductVariationsAsync(wooLineItem.ProductID)
          If wooProductVariations Is Nothing OrElse wooProductVariations.Count <> 1 Then
            failures.Add(New FailureEntry(
                         "WooCommerce product is variable, but VariationID is 0 and product has more than one variation; order is likely corrupt",
                         Nothing,
                         order,
                         wooLineItem,
                         wooProduct,
                         Nothing))
            productWeightsDefined = False
            Continue For
          End If
          wooVariation = wooProductVariations(0)
        Else
          wooVariation = Await wooData.GetProductVariationAsync(wooLineItem.ProductID, wooLineItem.VariationID)
          If wooVariation Is Nothing Then
            failures.Add(New FailureEntry(
                         "WooCommerce product is variable, but the ordered variation was not found; order is likely corrupt",
                         Nothing,
                         order,
                         wooLineItem,
                         wooProduct,
                         wooVariation))
            productWeightsDefined = False
            Continue For
          End If
        End If

        Dim variationWeight As Decimal
        ' The metadata weight is used only when it is present and parses as a Decimal.
        ' Decimal.TryParse uses the current culture's number format.
        If wooVariation.MetaDataValue(PRODUCT_VARIATION_METADATA_WEIGHT_KEY) Is Nothing OrElse
           Not Decimal.TryParse(wooVariation.MetaDataValue(PRODUCT_VARIATION_METADATA_WEIGHT_KEY).ToString(), variationWeight) Then

          Dim variationName = wooVariation.Description.Trim()
          If variationName.StartsWith("<p>") AndAlso
             variationName.EndsWith("</p>") Then
            ' Removes one surrounding paragraph tag. For example, "<p>1kg</p>" has length 10, so
            ' Substring(3, 3) gives "1kg".
            variationName = variationName.Substring(3, variationName.Length - 3 - 4)
          End If
          If productWeights.ContainsKey(variationName.ToLower()) Then
            variationWeight = productWeights(variationName.ToLower())
          Else
            failures.Add(New FailureEntry(
                         "WooCommerce variation metadata not set and not found by description",
                         Nothing,
                         order,
                         wooLineItem,
                         wooProduct,
                         wooVariation))
            productWeightsDefined = False
            Continue For
          End If
        End If

        ' Changes the order in place, so calling this twice on the same order multiplies the
        ' quantity twice. For example, a quantity of 2 with weight 0.5 becomes 1.
        wooLineItem.Quantity *= variationWeight
      End If
    Next

    Return productWeightsDefined

  End Function

  Private Async Function FilterOutImportedOrdersAsync(site As DbSmsWebOrderSite, source As List(Of WooCommerceOrder), smsConn As SqlClient.SqlConnection, Optional smsTrans As SqlClient.SqlTransaction = Nothing) As Task(Of List(Of WooCommerceOrder))

    Dim wooIds As List(Of String)

    ' Collects the identifiers of every order already recorded as downloaded for this site. The
    ' optional transaction is passed straight through to the load.
    wooIds = (
      Await DbSmsWebOrderDownloaded.LoadAllByWebOrderSiteIDAsync(site.WebOrderSiteID, smsConn, smsTrans)).Select(Function(wod) wod.WebOrderDownloadedOrderIdentifier).ToList()

    ' FindAll returns a new list and leaves the source list unchanged. Each order is checked with
    ' a linear search of the identifier list.
    Return source.FindAll(Function(x) Not wooIds.Contains(x.ID.Value))
  End Function

End Class
