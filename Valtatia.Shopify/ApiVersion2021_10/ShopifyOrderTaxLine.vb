' Maps one tax charge on a line item or shipping line: the tax amount, its rate and title, and
' that amount in both currencies.
Imports Newtonsoft.Json
Imports System.ComponentModel

Namespace ApiVersion2021_10
Public Class ShopifyOrderTaxLine

  <JsonProperty("price")>
  Public Property Price As Decimal
  <JsonProperty("rate")>
  Public Property Rate As Decimal
  <JsonProperty("title")>
  Public Property Title As String
  <JsonProperty("price_set")>
  <TypeConverter(GetType(ExpandableTypeConverter))>
  Public Property PriceSet As ShopifyOrderPriceSet

  Public Overrides Function ToString() As String
    Return CStr(Me.Price)
  End Function

End Class

End Namespace
