' Maps one shipping charge of an order from JSON. It keeps the tax-inclusive price before and
' after discount as they were read. The tax-exclusive and tax amounts are worked out from the
' attached tax lines on every read, so they follow any change to TaxLines. The before-discount tax
' and the after-discount tax are the same sum.
Imports Newtonsoft.Json
Imports System.ComponentModel

Namespace ApiVersion2021_10
Public Class ShopifyOrderShippingLine

  <JsonProperty("id")>
  Public Property ID As Long
  <JsonProperty("code")>
  Public Property Code As String
  <JsonProperty("title")>
  Public Property Title As String
  ' Price before discount
  <JsonProperty("price")>
  Public Property PriceInc As Decimal
  ''' <summary>
  ''' Ex is Inc minus the summed tax: a price of 11.50 with one tax line of 1.50 gives 10.00.
  ''' </summary>
  <JsonIgnore>
  Public ReadOnly Property PriceEx As Decimal
    Get
      Return Me.PriceInc - Me.PriceTax
    End Get
  End Property
  <JsonIgnore>
  Public ReadOnly Property PriceTax As Decimal
    Get
      ' An empty TaxLines list sums to 0, and then PriceEx equals PriceInc.
      Return Me.TaxLines.Select(Function(sotlLine) sotlLine.Price).Sum
    End Get
  End Property
  ' Price after discount
  <JsonProperty("discounted_price")>
  Public Property DiscountedPriceInc As Decimal
  <JsonIgnore>
  Public ReadOnly Property DiscountedPriceEx As Decimal
    Get
      Return Me.DiscountedPriceInc - Me.DiscountedPriceTax
    End Get
  End Property
  <JsonIgnore>
  Public ReadOnly Property DiscountedPriceTax As Decimal
    Get
      Return Me.TaxLines.Select(Function(sotlLine) sotlLine.Price).Sum
    End Get
  End Property
  ''' <summary>
  ''' The property is read-only, so Newtonsoft fills this existing list in place instead of
  ''' replacing it.
  ''' </summary>
  <JsonProperty("tax_lines")>
  Public ReadOnly Property TaxLines As New List(Of ShopifyOrderTaxLine)
  <JsonProperty("price_set")>
  <TypeConverter(GetType(ExpandableTypeConverter))>
  Public Property PriceSet As ShopifyOrderPriceSet
  <JsonProperty("discounted_price_set")>
  <TypeConverter(GetType(ExpandableTypeConverter))>
  Public Property DiscountedPriceSet As ShopifyOrderPriceSet
  <JsonProperty("source")>
  Public Property Source As String

End Class

End Namespace
