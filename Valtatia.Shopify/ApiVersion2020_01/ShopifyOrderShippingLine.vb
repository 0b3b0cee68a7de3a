' Deserializes a shipping line and derives tax-exclusive figures for both the original and the
' discounted price. PriceTax adds up the tax line amounts. DiscountedPriceTax ignores those
' amounts and instead backs the tax out of DiscountedPriceInc using the summed tax line rates.
Imports System.ComponentModel
Imports Newtonsoft.Json


Namespace ApiVersion2020_01
Public Class ShopifyOrderShippingLine
  <JsonProperty("id")>
  Public Property ID As Int64

  <JsonProperty("code")>
  Public Property Code As String

  <JsonProperty("title")>
  Public Property Title As String

  <JsonProperty("price")>
  Public Property PriceInc As Decimal

  <JsonIgnore>
  Public ReadOnly Property PriceEx As Decimal
    Get
      Return PriceInc - PriceTax
    End Get
  End Property

  <JsonIgnore>
  Public ReadOnly Property PriceTax As Decimal
    Get
      Dim pt As Decimal = 0

      For Each taxLine As ShopifyOrderTaxLine In TaxLines
        pt += taxLine.Price
      Next

      Return pt
    End Get
  End Property

  <JsonProperty("discounted_price")>
  Public Property DiscountedPriceInc As Decimal

  <JsonIgnore>
  Public ReadOnly Property DiscountedPriceEx As Decimal
    Get
      Return DiscountedPriceInc - DiscountedPriceTax
    End Get
  End Property

  <JsonIgnore>
  Public ReadOnly Property DiscountedPriceTax As Decimal
    Get
      Dim totalRate As Decimal = 0
      For Each taxLine As ShopifyOrderTaxLine In TaxLines
        totalRate += taxLine.Rate
      Next
      ' Example: a discounted price of 11.50 with one tax line at rate 0.15 gives 11.50 / 1.15 =
      ' 10.00, times 0.15 = 1.50, so DiscountedPriceEx is 10.00. Math.Round uses banker's rounding
      ' here, so an exact half cent goes to the even digit.
      Return Math.Round(DiscountedPriceInc / (1 + totalRate) * totalRate, 2) ' remove tax first, then calculate how much tax was originally paid
    End Get
  End Property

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
